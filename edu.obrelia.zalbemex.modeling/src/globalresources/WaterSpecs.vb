' Supplies the charge, diffusion coefficient and molecular weight of each dissolved water species,
' and serves as the model's parameter group for them. Three private dictionaries keyed by species
' name are projected into arrays in NameList.WATER_SPECS_LIST order. setupFactorsTable combines
' those arrays into one shared Hashtable of WaterSpeciesElement entries, and every static lookup
' reads that table, so it must be built first. The constructor builds it, and later calls return
' at once.
Imports System
Namespace globalresources
<Serializable()>
Public Class WaterSpecs
    Inherits basemodel.ParamGroup
    ''' <summary>
    ''' Shared by all instances and Nothing until setupFactorsTable runs; indexing it before then
    ''' throws NullReferenceException.
    ''' </summary>
    Public Shared Water_Species_Table As Hashtable

    Private mConc As Double

    ''' <summary>
    ''' Every name in NameList.WATER_SPECS_LIST needs an entry here and in the two dictionaries
    ''' below, or the projections into arrays throw when the class is first used.
    ''' </summary>
    Private Shared _specCharges As New Dictionary(Of String, Integer) From {
        {NameList.WATER_SPEC_H, 1},
        {NameList.WATER_SPEC_OH, -1},
        {NameList.WATER_SPEC_CO2, 0},
        {NameList.WATER_SPEC_H2CO3, 0},
        {NameList.WATER_SPEC_HCO3, -1},
        {NameList.WATER_SPEC_CO3, -2},
        {NameList.WATER_SPEC_FE2, 2},
        {NameList.WATER_SPEC_HAC, 0},
        {NameList.WATER_SPEC_AC, -1},
        {NameList.WATER_SPEC_H2S, 0},
        {NameList.WATER_SPEC_HS, -1},
        {NameList.WATER_SPEC_S2, -2},
        {NameList.WATER_SPEC_NA, 1},
        {NameList.WATER_SPEC_Cl, -1},
        {NameList.WATER_SPEC_CA2, 2},
        {NameList.WATER_SPEC_BA, 2},
        {NameList.WATER_SPEC_K, 1},
        {NameList.WATER_SPEC_SO4, -2},
        {NameList.WATER_SPEC_Mg, 2},
        {NameList.WATER_SPEC_SR, 2},
        {NameList.WATER_SPEC_O2, 0},
        {NameList.WATER_SPEC_NH4, 1}
    }

    Private Shared _diffCoeffs As New Dictionary(Of String, Double) From {
        {NameList.WATER_SPEC_H, 0.000000009321},
        {NameList.WATER_SPEC_OH, 0.00000000526},
        {NameList.WATER_SPEC_CO2, 0.00000000196},
        {NameList.WATER_SPEC_H2CO3, 0.000000002},
        {NameList.WATER_SPEC_HCO3, 0.000000001105},
        {NameList.WATER_SPEC_CO3, 0.00000000092},
        {NameList.WATER_SPEC_FE2, 0.00000000072},
        {NameList.WATER_SPEC_HAC, 0.00000000124},
        {NameList.WATER_SPEC_AC, 0.000000001089},
        {NameList.WATER_SPEC_H2S, 0.00000000161},
        {NameList.WATER_SPEC_HS, 0.000000002},
        {NameList.WATER_SPEC_S2, 0.000000002},
        {NameList.WATER_SPEC_NA, 0.000000001334},
        {NameList.WATER_SPEC_Cl, 0.000000002032},
        {NameList.WATER_SPEC_CA2, 0.000000000792},
        {NameList.WATER_SPEC_BA, 0.000000000847},
        {NameList.WATER_SPEC_K, 0.000000001},
        {NameList.WATER_SPEC_SO4, 0.000000001065},
        {NameList.WATER_SPEC_Mg, 0.000000001},
        {NameList.WATER_SPEC_SR, 0.000000000791},
        {NameList.WATER_SPEC_O2, 0.0000000022},
        {NameList.WATER_SPEC_NH4, 0.0000000198}
    }

    Private Shared _molecularWeights As New Dictionary(Of String, Double) From {
        {NameList.WATER_SPEC_H, 1.0},
        {NameList.WATER_SPEC_OH, 17.0},
        {NameList.WATER_SPEC_CO2, 44.0},
        {NameList.WATER_SPEC_H2CO3, 62.0},
        {NameList.WATER_SPEC_HCO3, 61.0},
        {NameList.WATER_SPEC_CO3, 60.0},
        {NameList.WATER_SPEC_FE2, 56.0},
        {NameList.WATER_SPEC_HAC, 60.05},
        {NameList.WATER_SPEC_AC, 59.05},
        {NameList.WATER_SPEC_H2S, 34.0},
        {NameList.WATER_SPEC_HS, 33.0},
        {NameList.WATER_SPEC_S2, 32.0},
        {NameList.WATER_SPEC_NA, 23.0},
        {NameList.WATER_SPEC_Cl, 35.45},
        {NameList.WATER_SPEC_CA2, 40.0},
        {NameList.WATER_SPEC_BA, 137.0},
        {NameList.WATER_SPEC_K, 39.1},
        {NameList.WATER_SPEC_SO4, 96.0},
        {NameList.WATER_SPEC_Mg, 24.3},
        {NameList.WATER_SPEC_SR, 87.6},
        {NameList.WATER_SPEC_O2, 32.0},
        {NameList.WATER_SPEC_NH4, 18.04}
    }

    ''' <summary>
    ''' Shared fields initialize in declaration order, so these projections must stay below the
    ''' dictionaries they read. Position i in each array matches position i in WATER_SPECS_LIST, and
    ''' setupFactorsTable relies on that.
    ''' </summary>
    Public Shared species_charge As Integer() = 
        NameList.WATER_SPECS_LIST.Select(Function(specName) _specCharges(specName)).ToArray

    Public Shared species_diff_coef As Double() = 
        NameList.WATER_SPECS_LIST.Select(Function(specName) _diffCoeffs(specName)).ToArray

    Public Shared species_molecular_weight As Double() = 
        NameList.WATER_SPECS_LIST.Select(Function(specName) _molecularWeights(specName)).ToArray

    Public Sub New(ByRef parent As basemodel.AbstractModel, ByVal name As String)
        MyBase.New(parent, name)
        ' Building the shared table here means the static lookups work as soon as any instance
        ' exists.
        setupFactorsTable()
    End Sub

    Public Shared Sub setupFactorsTable()

        ' The table is filled only on the first call; later calls leave it as built.
        If Water_Species_Table IsNot Nothing Then
            Exit Sub
        End If

        Water_Species_Table = New Hashtable

        For i As Integer = 0 To NameList.WATER_SPECS_LIST.Count - 1

            ' Index stores the species' position in WATER_SPECS_LIST, which is the value
            ' getWaterSpecIndex returns.
            Dim wse As WaterSpeciesElement =
                      New WaterSpeciesElement(i, species_charge(i), species_diff_coef(i), species_molecular_weight(i))

            ' Hashtable.Add throws ArgumentException on a repeated key, so the names in the list
            ' must be distinct.
            Water_Species_Table.Add(NameList.WATER_SPECS_LIST(i), wse)

        Next i

    End Sub

    ''' <summary>
    ''' Two combined names are resolved specially. Any other name is looked up directly; a name
    ''' missing from the table yields Nothing, and reading MolecularWeight then throws
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Function get_molecular_weight(ByVal speciesName As String) As Double

        Dim mw As Double
        ' The combined sulfide name averages its three forms: (34 + 33 + 32) / 3 = 33.
        If speciesName = NameList.WATER_SPEC_H2S_HS_S Then
            mw = CType(Water_Species_Table(NameList.WATER_SPEC_H2S), WaterSpeciesElement).MolecularWeight +
                 CType(Water_Species_Table(NameList.WATER_SPEC_HS), WaterSpeciesElement).MolecularWeight +
                 CType(Water_Species_Table(NameList.WATER_SPEC_S2), WaterSpeciesElement).MolecularWeight
            mw /= 3

        Else
            ' The combined acetate name takes the acid form's weight of 60.05, not an average with
            ' 59.05.
            If speciesName = NameList.WATER_SPEC_HAC_AC Then
                mw = CType(Water_Species_Table(NameList.WATER_SPEC_HAC), WaterSpeciesElement).MolecularWeight
            Else
                mw = CType(Water_Species_Table(speciesName), WaterSpeciesElement).MolecularWeight
            End If

        End If

        Return mw

    End Function

    ''' <summary>
    ''' The same as get_molecular_weight, under the name other versions use.
    ''' </summary>
    Public Shared Function molecular_weight(ByVal speciesName As String) As Double
        Return get_molecular_weight(speciesName)
    End Function

    ''' <summary>
    ''' As in get_molecular_weight, an unknown name gives a Nothing element and reading its field
    ''' throws.
    ''' </summary>
    Public Shared Function getWaterSpecDiffCoef(ByVal speciesName As String) As Double

        Dim dc As Double = CType(Water_Species_Table(speciesName), WaterSpeciesElement).Diffusion

        Return dc

    End Function

    Public Shared Function getWaterSpecCharge(ByVal speciesName As String) As Integer

        ' Charge is stored as Double in the element, so CInt turns it back into a whole number;
        ' for CO3, -2.0 becomes -2.
        Dim ch As Integer = CInt(CType(Water_Species_Table(speciesName), WaterSpeciesElement).Charge)

        Return ch

    End Function

    Public Shared Function getWaterSpecIndex(ByVal specieName As String) As Integer

        ' Unlike the other lookups, an unknown name returns -1 instead of throwing.
        If Water_Species_Table(specieName) Is Nothing Then
            Return -1
        End If

        Dim index As Integer = CType(Water_Species_Table(specieName), WaterSpeciesElement).Index
        Return index

    End Function

    Public Overrides Sub writeComments(ByRef caseFileStream As IO.StreamWriter)

        caseFileStream.WriteLine("# water species")

    End Sub

    Public Overrides Sub afterCalculation()
        MyBase.afterCalculation()
        ' After the base step, each parameter in the group notifies its listeners with an empty
        ' string, once per calculation.
        For Each pattern As param.AbstractParameter In mParamHashTable.Values
            pattern.notifyListeners("")
        Next
    End Sub

    Public Sub setPureWater()
    End Sub

    Public Sub setKnownpH()
    End Sub

    Public Sub setUnKnownpH()
    End Sub

End Class

''' <summary>
''' Holds one species' values as stored in the shared table. The fields are public and writable, and
''' the Hashtable returns the same instance to every caller, so a change through one reference is
''' seen by all.
''' </summary>
Public Class WaterSpeciesElement
    Public Charge As Double
    Public Diffusion As Double
    Public Index As Integer
    Public MolecularWeight As Double

    Public Sub New(ByVal i As Integer, ByVal ch As Double, ByVal diff As Double, ByVal mw As Double)
        Index = i
        Charge = ch
        Diffusion = diff
        MolecularWeight = mw
    End Sub

    Public Overrides Function ToString() As String
        ' Joins charge, diffusion and molecular weight with commas, formatted by the current
        ' culture; in an English culture, H gives "1, 9.321E-09, 1".
        Return Charge.ToString() & ", " & Diffusion.ToString() & ", " & MolecularWeight.ToString()
    End Function
End Class
End Namespace
