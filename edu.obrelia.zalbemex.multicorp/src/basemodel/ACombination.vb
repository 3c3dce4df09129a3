' Builds one point of a parameter sweep: a list of values paired position by position with the
' varying parameters they belong to, plus the total pressure used to turn mole percentages into
' partial pressures. Combinations are grown one value at a time with addValue, and each call
' returns a new object. updatePointModel later writes every value into a case's parameters,
' converting percentage-typed values first and recording each value on its varying parameter.
Namespace basemodel
Public Class ACombination
    ''' <summary>
    ''' Used by updatePointModel to turn a mole percentage into a partial pressure; addValue copies
    ''' it into each new combination, and genCombinations replaces it when total pressure itself is
    ''' varied.
    ''' </summary>
    Public totalPressure As Double


    Sub New(ByVal totalPressure As Double)
        Me.totalPressure = totalPressure
    End Sub

    Sub setTotalPressure(ByVal totalPressure As Double)
        Me.totalPressure = totalPressure
    End Sub

    ''' <summary>
    ''' Parallel lists: combination(i) is the value for baseParams(i). Both stay Nothing until an
    ''' instance is produced by addValue, so getLength or updatePointModel on a freshly constructed
    ''' instance raises NullReferenceException.
    ''' </summary>
    Private combination As List(Of Double)
    Private baseParams As List(Of modeling.param.VaryingParameter)

    ''' <summary>
    ''' Returns a new combination one entry longer and leaves this one unchanged. Both lists are
    ''' copied, so sibling combinations extended from the same parent do not share entries. The copy
    ''' keeps this instance's totalPressure.
    ''' </summary>
    Function addValue(ByVal baseParam As modeling.param.VaryingParameter, ByVal value As Double) As ACombination
        Dim co As New ACombination(totalPressure)
        If combination IsNot Nothing Then
            co.combination = New List(Of Double)(combination)
        Else
            co.combination = New List(Of Double)
        End If

        If baseParams IsNot Nothing Then
            co.baseParams = New List(Of modeling.param.VaryingParameter)(baseParams)
        Else
            co.baseParams = New List(Of modeling.param.VaryingParameter)
        End If

        co.combination.Add(value)
        co.baseParams.Add(baseParam)

        Return co
    End Function

    ''' <summary>
    ''' Pushes each value into the matching parameter of the case and returns the same case object.
    ''' The target is looked up by the base parameter's name: soil thickness, burial ratio and MEG
    ''' go to the condensation model, insulation properties to the first insulation row, and
    ''' anything else to the case itself.
    ''' </summary>
    Function updatePointModel(ByVal cc As AbstractCase) As AbstractCase

        For v As Integer = 0 To combination.Count - 1

            Dim p As modeling.param.Parameter
            If baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.SOIL_THICKNESS Or baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.BURIAL_RATIO Or baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.MEG_DEG Then
                p = cc.getModel(modeling.globalresources.NameList.MODEL_TYPE_CONDENSATION).getParameter(baseParams(v).BaseParam.ParamName)
            ElseIf baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.INSULATION_CONDUCTIVITY Or baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.INSULATION_THICKNESS Then
                Dim insulationTab = DirectCast(cc.getModel(modeling.globalresources.NameList.MODEL_TYPE_CONDENSATION).getParamGroup(modeling.globalresources.NameList.INSULATION), modeling.basemodel.ParamTable)
                ' The insulation table must hold at least one row before row 0 is read, so one
                ' layer is added when it is empty.
                If insulationTab.getNumberOfRow <= 0 Then
                    DirectCast(cc.getModel(modeling.globalresources.NameList.MODEL_TYPE_CONDENSATION), multicorp.condensation.AbstractCondensationModel).addInsulationLayer()
                End If
                p = DirectCast(cc.getModel(modeling.globalresources.NameList.MODEL_TYPE_CONDENSATION).getParamGroup(modeling.globalresources.NameList.INSULATION), modeling.basemodel.ParamTable).getParamGroups()(0).getParameter(baseParams(v).BaseParam.ParamName)
            Else
                p = cc.getParameter(baseParams(v).BaseParam.ParamName)
            End If

            If p IsNot Nothing Then
                ' Percent-typed targets get a converted number. Burial ratio and MEG become a
                ' fraction: a viewed 25 percent stores 0.25. Other percentages become partial
                ' pressures: a viewed 2 mol percent with totalPressure 10 stores 2 * 10 / 100 =
                ' 0.2.
                If p.getCurrentUnit.getUnitType.getName = edu.obrelia.zalbemex.util.units.UnitType.PERCENT.getName Then
                    Dim pp As Double
                    If baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.BURIAL_RATIO Or baseParams(v).BaseParam.ParamName = modeling.globalresources.NameList.MEG_DEG Then
                        pp = CDbl(baseParams(v).BaseParam.getViewValue(combination(v), edu.obrelia.zalbemex.util.units.Unit.PERCENTAGE, False, Nothing))
                        combination(v) = pp / 100
                    Else
                        pp = CDbl(baseParams(v).BaseParam.getViewValue(combination(v), edu.obrelia.zalbemex.util.units.Unit.MOL_PERCENTAGE, False, Nothing))
                        combination(v) = pp * totalPressure / 100
                    End If
                    ' The converted number replaces the stored entry, so setCurrent below also
                    ' receives it.
                    p.setValue(combination(v), True, True, False, False)
                ElseIf p.ParamName = modeling.globalresources.NameList.PH Then
                    ' Selects option index 0 of the pH type parameter before the pH value is
                    ' applied.
                    CType(cc.getParameter(modeling.globalresources.NameList.PH_TYPE), modeling.param.OptionParameter).setOption(0)
                    p.setValue(combination(v), True, True, False, False)
                Else
                    p.setValue(combination(v), True, True, False, False)
                End If
            End If

            ' Runs even when no target parameter was found, so the varying parameter still records
            ' this point's value.
            baseParams(v).setCurrent(combination(v))


        Next

        Return cc
    End Function

    Function getLength() As Integer
        Return combination.Count
    End Function

    Function getCombination() As List(Of Double)
        Return combination
    End Function

End Class
End Namespace
