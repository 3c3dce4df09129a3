Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.phase
Imports MathNet.Numerics.LinearAlgebra

Partial Public Class Fluid

    ' Convert this Fluid to a corresponding DTO including complete isolation of data from Fluid
    Public Function getFluidData() As FluidData
        Dim f As New FluidData With {.T = Me.Temperature, .P = Me.Pressure}
        If Not Me.AqPhase Is Nothing Then
            With Me.AqPhase
                f.AqSpecies = .Species.Select(Function(spec As Chemical) spec.Name).ToList
                If .AlkalinityIsSet Then
                    f.Alkalinity = .Alkalinity
                Else
                    ' Missing alkalinity is stored as 0, so adding fluids treats it as none.
                    f.Alkalinity = 0.0
                End If
            End With
        Else
            With f
                .Alkalinity = 0
            End With
        End If
        If Not Me.GasPhase Is Nothing Then
            With Me.GasPhase
                f.GasSpecies = .Species.Select(Function(spec As Chemical) spec.Name).ToList
            End With
        End If
        If Not Me.OilPhase Is Nothing Then
            With Me.OilPhase
                f.OilSpecies = .Species.Select(Function(spec As Chemical) spec.Name).ToList
                If TypeOf (Me.OilPhase) Is BlackOil Then
                    Dim bo As BlackOil = Me.OilPhase
                    f.BlackOilPhase = True
                    f.OilDensity = Me.OilPhase.Density
                    If bo.ViscosityCalculation = BlackOil.ViscosityModel.Constant Then
                        f.OilViscosity = Me.OilPhase.Viscosity
                    Else
                        ' -1.0 marks a non-constant viscosity. The + operator compares it like
                        ' any other value, so two such black oils always match on viscosity.
                        f.OilViscosity = -1.0
                    End If
                    ' The volume flow is taken at this fluid's own temperature and pressure.
                    f.OilVolFlowRate = Me.OilPhase.calcVolFlowRate(Me.Temperature, Pressure)
                End If
            End With
        End If
        If Me.SolidPhases.Count > 0 Then
            ' Each solid phase is recorded only by the name of its first species.
            f.SolidPhases = Me.SolidPhases.Select(Function(phase As SolidPhase) phase.Species(0).Name).ToList
        End If

        Dim newSpeciesDict As New Dictionary(Of String, Double)

        ' Set the new temporary mole data to be used in following loops
        For Each pair In Me.SpeciesMolarFlowRates
            ' Primary and secondary species are left out here and added back after migration,
            ' so their moles are not counted twice.
            If Not Me.PrimarySpec.Contains(pair.Key) And Not Me.SecondarySpec.Contains(pair.Key) Then
                ' We only want chemicals that are not in the primary or secondary spec lists
                If Not newSpeciesDict.Keys.Contains(pair.Key.Name) Then newSpeciesDict.Add(pair.Key.Name, 0.0)
                ' Entries are keyed by name, so chemicals sharing a name are summed into one
                ' entry.
                newSpeciesDict(pair.Key.Name) += pair.Value
            End If
        Next

        ' If the species outside the primary and secondary lists already carry the whole
        ' overall flow (within 1e-9), no migration is done.
        If Math.Abs(newSpeciesDict.Values.Sum - Me.OverallMolarFlowRate) < 1 * 10 ^ -9 Then
            ' What flow goes in, equals the flow that comes out
            f.MolesDict = newSpeciesDict
            Return f
        Else
            ' Otherwise, we need to migrate the moles of the fluid
            Dim speciesRemovedDict As New Dictionary(Of Chemical, Double)
            Dim speciesAddedDict As New Dictionary(Of Chemical, Double)

            ' Ensure there are the correct reactions according to what is present in the system
            If Me.Reactions Is Nothing Then
                ' Reactions are rebuilt only when absent or empty. An existing list is used as
                ' is, and its order defines the matrix rows.
                Me.clearReactions()
                Me.identifyReactions()
            ElseIf Me.Reactions.Count = 0 Then
                Me.clearReactions()
                Me.identifyReactions()
            End If

            ' Get a list of the primary species that will capture the excess (i.e. HCO3 for CO2)
            Dim spList As List(Of Chemical) = Me.PrimarySpec
            spList.AddRange(Me.SecondarySpec)
            ' Matrix columns follow this list: primary species first, then secondary species.
            Dim compCount As Integer = spList.Count
            Dim rxnCount As Integer = Me.Reactions.Count

            ' Define a matrix containing the stoichiometric numbers for species on the primary side of the reaction
            ' Reactants will be negative, products positive
            Dim stoicMat As Matrix(Of Double) = CreateMatrix.Dense(Of Double)(rxnCount, compCount, 0.0)
            ' The base extent of reaction will be used to calculate the new moles
            Dim baseRxnExtent As Vector(Of Double) = CreateVector.Dense(Of Double)(rxnCount, 0.0)

            ' Fill in the matrix
            For rxn As Integer = 0 To rxnCount - 1
                Dim rxnObj As ChemicalReaction = Me.Reactions(rxn)
                For spIndex As Integer = 0 To compCount - 1
                    ' A species absent from a reaction keeps a zero coefficient in that row.
                    If rxnObj.Stoichiometry.ContainsKey(spList(spIndex)) Then
                        stoicMat(rxn, spIndex) = rxnObj.Stoichiometry(spList(spIndex))
                    End If
                Next
                baseRxnExtent(rxn) = rxnObj.BaseReactionExtent
            Next

            Dim molesInit As Vector(Of Double) = CreateVector.Dense(Of Double)(compCount, 0.0)
            For c As Integer = 0 To compCount - 1
                molesInit(c) = Me.SpeciesMolarFlowRates(spList(c))
            Next

            ' This vector will store the new moles (after migrating) in the following loop
            Dim molesNew As Vector(Of Double) = molesInit.Clone

            ' Iterate at most 20 times in order to migrate the moles from secondary species to primary species
            Dim iter As Integer = 0
            While True
                iter += 1
                ' A pass can move moles back onto a secondary species through a shared
                ' reaction, so passes repeat. After 20 passes without all extents near zero,
                ' ReactionException is thrown.
                If iter > 20 Then Throw New ReactionException("Could not migrate moles to primary species")
                ' Construct the extent of rxn vector
                Dim extentsRxn = Vector(Of Double).Build.Dense(rxnCount, 0.0)
                ' For each secondary species, quantify the production of primary species 

                For Each secondComp In Me.SecondarySpec
                    'Looping through each secondary species
                    ' Find the primary species the secondary species has most stake in, and use that reaction only. Having multiple reactions would allow for arbitrary number of moles to change
                    Dim spCompNdx As Integer = spList.IndexOf(secondComp)

                    Dim rxn_obj As ChemicalReaction = Nothing
                    Dim max_spec_ct As Integer = 0
                    ' Only the associated reaction with the most primary species is used. On a
                    ' tie the first one seen wins, because the comparison is strict.
                    For Each rxn_ndx In secondComp.AssociatedReactions
                        If rxn_ndx.PrimarySpecies.Count > max_spec_ct Then
                            rxn_obj = rxn_ndx
                            max_spec_ct = rxn_ndx.PrimarySpecies.Count
                        End If
                    Next

                    ' A secondary species with no associated reactions keeps its moles
                    ' unchanged.
                    If rxn_obj Is Nothing Then
                        Continue For
                    End If

                    ' The extent below is chosen so this secondary species goes to zero. For
                    ' example, with 2.0 moles and a stoichiometric number of -1, the extent is
                    ' 2.0, and every other species in that reaction changes by its own number
                    ' times 2.0.
                    Dim rxnIndex As Integer = Me.Reactions.IndexOf(rxn_obj)

                    ' If this rxn already has an extent set, do not transfer
                    If extentsRxn(rxnIndex) <> 0.0 Then
                        ' Two secondary species can pick the same reaction. The first one in
                        ' SecondarySpec order sets its extent, and later ones are skipped in
                        ' this pass.
                        Continue For
                    End If

                    ' Solve for the extent of each primary reaction that is necessary to migrate moles
                    extentsRxn(rxnIndex) = -molesNew(spCompNdx) / stoicMat(rxnIndex, spCompNdx)
                Next

                ' All extents near zero are taken to mean nothing remains to migrate.
                If extentsRxn.AbsoluteMaximum() < 1 * 10 ^ -9 Then
                    'we have migrated all we can
                    Exit While
                End If

                Dim molesOld As Vector(Of Double) = molesNew.Clone
                ' All extents are applied together. Each species changes by the sum over
                ' reactions of its stoichiometric number times that reaction's extent.
                molesNew += stoicMat.Transpose * extentsRxn
                Dim molesChangeCum = molesNew - molesOld
            End While

            For Each comp In spList
                If Not newSpeciesDict.Keys.Contains(comp.Name) Then newSpeciesDict.Add(comp.Name, 0.0)
                newSpeciesDict(comp.Name) += molesNew(spList.IndexOf(comp))
            Next

            f.MolesDict = newSpeciesDict
            Return f
        End If
    End Function

    ''' <summary>
    ''' Adds the properties of two fluids. 
    ''' </summary>
    Public Shared Operator +(f1 As Fluid, f2 As Fluid) As Fluid
        ' The sum is built on the first snapshot, and a new Fluid is created from it.
        Dim fdat1 As FluidData = f1.getFluidData
        Dim fdat2 As FluidData = f2.getFluidData

        ' Add the two fluid data objects together (make changes in the first fluid)
        For Each pair In fdat2.MolesDict
            ' Species are matched by name, and a species missing from the first fluid starts
            ' at zero.
            If Not fdat1.MolesDict.Keys.Contains(pair.Key) Then fdat1.MolesDict.Add(pair.Key, 0.0)
            fdat1.MolesDict(pair.Key) += pair.Value
        Next

        ' Next set the phases to the same set so long as they are not present in the first fluid
        For Each sp In fdat2.GasSpecies
            If Not fdat1.GasSpecies.Contains(sp) Then
                fdat1.GasSpecies.Add(sp)
            End If
        Next

        For Each sp In fdat2.OilSpecies
            If Not fdat1.OilSpecies.Contains(sp) Then
                fdat1.OilSpecies.Add(sp)
            End If
        Next

        For Each sp In fdat2.AqSpecies
            If Not fdat1.AqSpecies.Contains(sp) Then
                fdat1.AqSpecies.Add(sp)
            End If
        Next

        For Each phase As String In fdat2.SolidPhases
            If Not fdat1.SolidPhases.Contains(phase) Then
                fdat1.SolidPhases.Add(phase)
            End If
        Next

        With fdat1
            .Alkalinity += fdat2.Alkalinity
        End With

        If fdat1.BlackOilPhase And fdat2.BlackOilPhase Then
            ' Oils match when density differs by at most 0.1 and viscosity by at most 0.001.
            ' Otherwise EquilibriumException is thrown.
            If Math.Abs(fdat1.OilDensity - fdat2.OilDensity) > 0.1 Or Math.Abs(fdat1.OilViscosity - fdat2.OilViscosity) > 0.001 Then
                Trace.WriteLine("Black oil mismatch. Please make sure oil phases are consistent.")
                Throw New EquilibriumException("Could not add fluids together")
            Else
                With fdat1
                    .OilVolFlowRate += fdat2.OilVolFlowRate
                End With
            End If
        ElseIf fdat1.BlackOilPhase Or fdat2.BlackOilPhase Then
            ' If the second fluid (fdat2) defines the black oil, use the parameters from 2
            fdat1.BlackOilPhase = True
            ' When only the first fluid is black oil, its parameters stay, and the second
            ' fluid's oil volume flow is not added.
            If fdat2.BlackOilPhase Then
                fdat1.OilDensity = fdat2.OilDensity
                fdat1.OilViscosity = fdat2.OilViscosity
                fdat1.OilVolFlowRate = fdat2.OilVolFlowRate
            End If
        End If

        ' The result keeps the first fluid's temperature and pressure. The second fluid's T
        ' and P are not used.
        Return createFluidFromFluidData(fdat1)
    End Operator

    ''' <summary>
    ''' Unlike +, alkalinity and black oil data are taken from the first fluid unchanged.
    ''' </summary>
    Public Shared Operator -(f1 As Fluid, f2 As Fluid) As Fluid
        Dim fdat1 As FluidData = f1.getFluidData
        Dim fdat2 As FluidData = f2.getFluidData
        ' Subtract the two fluid data objects (make changes in the first fluid)
        For Each pair In fdat2.MolesDict
            ' Every species of the second fluid must exist in the first. Only presence is
            ' checked, not amount.
            If Not fdat1.MolesDict.Keys.Contains(pair.Key) Then Throw New NegativeMassException("The fluid being subtracted from has no species " & pair.Key)
            fdat1.MolesDict(pair.Key) -= pair.Value
        Next

        ' Next set the phases to the same set so long as they are not present in the first fluid
        For Each sp In fdat2.GasSpecies
            If Not fdat1.GasSpecies.Contains(sp) Then
                fdat1.GasSpecies.Add(sp)
            End If
        Next

        For Each sp In fdat2.OilSpecies
            If Not fdat1.OilSpecies.Contains(sp) Then
                fdat1.OilSpecies.Add(sp)
            End If
        Next

        For Each sp In fdat2.AqSpecies
            If Not fdat1.AqSpecies.Contains(sp) Then
                fdat1.AqSpecies.Add(sp)
            End If
        Next

        For Each phase As String In fdat2.SolidPhases
            If Not fdat1.SolidPhases.Contains(phase) Then
                fdat1.SolidPhases.Add(phase)
            End If
        Next
        Return createFluidFromFluidData(fdat1)
    End Operator
End Class

''' <summary>
''' A lightweight class to store fluid properties without behaviors. They are essentially a read only data object of a fluid state
''' </summary>
Public Class FluidData
    Public Property T As Double
    Public Property P As Double
    ''' <summary>
    ''' This is keyed by species name and stays Nothing until getFluidData sets it.
    ''' </summary>
    Public Property MolesDict As Dictionary(Of String, Double)
    Public Property Alkalinity As Double
    Public Property AqSpecies As New List(Of String)
    Public Property GasSpecies As New List(Of String)
    Public Property OilSpecies As New List(Of String)
    Public Property SolidPhases As New List(Of String)
    Public Property BlackOilPhase As Boolean = False
    Public Property OilVolFlowRate As Double = 0.0
    Public Property OilDensity As Double
    Public Property OilViscosity As Double
End Class
