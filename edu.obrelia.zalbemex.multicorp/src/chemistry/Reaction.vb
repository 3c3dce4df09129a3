Imports edu.obrelia.zalbemex.multicorp.chemistry
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace chemistry

    ''' <summary>
    ''' A reaction holds a species-to-coefficient table, negative for reactants and positive for
    ''' products. calculateReactionRates sets its forward and backward rates.
    ''' </summary>
    <Serializable()> Public MustInherit Class Reaction

        'The constants are named after the constants.txt file
        Enum RXN_INDEX
            RXN_H2O_DECOM = 1   'A1 H2O**
            RXN_H2CO3_COM = 2   'A3 CO2(g)+H2O<==>H2CO3
            RXN_H2CO3_DECOM = 3 'A4 H2CO3**
            RXN_HCO3_DECOM = 4  'A5 HCO3-**
            RXN_HAC_DECOM = 5   'A2 HAc**
            RXN_H2S_DECOM = 6   'B1 H2S**
            RXN_HS_DECOM = 7    'B2 HS-**
        End Enum

        Protected mSpecStoich As Hashtable

        Private rxnName As String
        Private rxnIndx As Integer

        Protected fwRate As Double
        Protected bwRate As Double

        Protected mChemModel As basemodel.ChemistryModel

        Public Sub New(ByRef model As basemodel.ChemistryModel)
            mChemModel = model
            ' The table must exist before buildStoich runs. Hashtable.Add throws on a duplicate
            ' key, so each species can appear only once per reaction.
            mSpecStoich = New Hashtable
            ' This overridable call runs before the derived constructor body. Overrides may rely
            ' only on mSpecStoich and mChemModel.
            buildStoich()

        End Sub

        ''' <summary>
        ''' each Reaction defines its own stoich. values.
        ''' </summary>
        Public MustOverride Sub buildStoich()

        ''' <summary>
        ''' Returns the amount of the requested species. If species is not participating in this reaction,
        ''' this species will not be in the stoich. table; the value 0 is returned in this case.
        ''' </summary>
        ''' <param name="specName">Name of the species to look for. </param>
        Public Function getSpecStoichPos(ByVal specName As String) As Integer
            If mSpecStoich.Contains(specName) Then
                Return mSpecStoich(specName)
            End If
            Return 0
        End Function


        ''' <summary>
        ''' Reaction rates need to be calculated each time temperature changes. Because temperature does
        ''' not change during an iteration of a flow step, temperature listener will inform the system
        ''' to call this method.
        ''' </summary>
        Public MustOverride Sub calculateReactionRates()

        ''' <summary>
        ''' Returns column stoich value. Column name is same as species name
        ''' </summary>
        Public Overridable Function getColInStoichMx(ByVal paramName) As Integer
            ' A missing key yields Nothing, which converts to 0 for the Integer result.
            Return mSpecStoich(paramName)
        End Function

        Public Function getTemperature()
            ' The value is treated as °C; the subclasses add 273.15 for kelvin.
            Return mChemModel.getCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
        End Function

        Public Overridable Function getForwardReactionRate() As Double
            Return fwRate
        End Function

        Public Overridable Function getBackwardRectionRate() As Double
            Return bwRate
        End Function

        Public Function generateEquationDesc() As String
            ' Reactants are prepended before "=" and products appended after it. With reactant A
            ' and products B+ and C, the result is "A=(B+)+C, fw,bw". Term order follows Hashtable
            ' key order.
            Dim eqToPrint As String = "="
            Dim tmpSpecName As String = ""
            If mSpecStoich.Count > 0 Then
                For Each specKey In mSpecStoich.Keys
                    ' Names containing + or - are wrapped in parentheses, so charges are not read
                    ' as separators.
                    If specKey.ToString.Contains("+") Or specKey.ToString.Contains("-") Then
                        tmpSpecName = "(" & specKey & ")"
                    Else
                        tmpSpecName = specKey.ToString
                    End If
                    'First print left side : Equation will have negative stoich values.
                    If mSpecStoich(specKey).ToString.Equals("-1") Then
                        ' "=" at position 0 means no reactant has been written yet.
                        If eqToPrint.IndexOf("=") = 0 Then
                            eqToPrint = tmpSpecName & eqToPrint
                        Else
                            eqToPrint = tmpSpecName & "+" & eqToPrint
                        End If
                    Else
                        ' "=" as the last character means no product has been written yet.
                        If eqToPrint.IndexOf("=") = eqToPrint.Length - 1 Then
                            eqToPrint &= tmpSpecName
                        Else
                            eqToPrint = eqToPrint & "+" & tmpSpecName
                        End If

                    End If
                Next
            End If


            ' Rates are formatted with the case-file number format.
            eqToPrint &= ", " & fwRate.ToString(AbstractModel.caseFileNumberFormat) & "," & bwRate.ToString(AbstractModel.caseFileNumberFormat)
            Return eqToPrint
        End Function

    End Class
End Namespace
