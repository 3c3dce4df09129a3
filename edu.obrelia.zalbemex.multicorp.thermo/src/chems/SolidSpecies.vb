Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.utils
Imports edu.obrelia.zalbemex.multicorp.thermo.ThermoModel

Namespace chems
Public Class SinglePhaseMineral
    Inherits SolidSpecies

    ''' <summary>
    ''' Molar Volume at reference condition, here we use 25°C and 1 bar as reference Volume is in [cm3/mol]
    ''' </summary>
    Public Property MolarVolume As Double
    ''' <summary>
    ''' At what temperature this mineral can no longer be stable.
    ''' </summary>
    ''' <remarks>Default value is 0, which means no temperature limitation</remarks>
    Public Property Tmax As Double = 0
    Public Property NumPhaseTrans As Integer
    ''' <summary>
    ''' Dictionary to hold HKF property parameters for changing ranges
    ''' </summary>
    Public Property HKF_props As Dictionary(Of Integer, Dictionary(Of String, Double))
    Private Shared HKF_a As String = "a"
    Private Shared HKF_b As String = "b"
    Private Shared HKF_c As String = "c"
    Private Shared transTemp As String = "Ttr" 'transition temperature
    Private Shared transVol As String = "Vtr" 'volume change at transition
    Private Shared transEnthalpy As String = "Htr" 'enthalpy change at transition
    Private Shared dPdTtr As String = "dPdTtr" 'dP/dT line slope at transition temperature 


    ''' <summary>
    ''' The embedded resource is loaded again on every call. Names are returned in document order.
    ''' </summary>
    Public Shared Function getAvailableMineralNames() As List(Of String)
        Dim thisAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        'Reading database from xml file about chemical species data
        Dim strm As Global.System.IO.Stream = thisAssembly.GetManifestResourceStream(ThermoNameList.AQSPEC_PROP_FILE)
        Dim xmldoc As XElement = XElement.Load(strm)
        strm.Close()
        Dim els As List(Of String) = (From el As XElement In xmldoc.Elements Where el.<Type>.Value = "Mineral" Select el.<Name>.Value).ToList
        Return els
    End Function
    ''' <summary>
    ''' Return an instance, given the species name
    ''' </summary>
    ''' <param name="minName"></param>
    ''' <returns>an instance created from the xml file</returns>
    Public Shared Function getMineralByName(ByVal minName As String) As SinglePhaseMineral
        Dim thisAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        'Reading database from xml file about chemical species data
        Dim strm As Global.System.IO.Stream = thisAssembly.GetManifestResourceStream(ThermoNameList.AQSPEC_PROP_FILE)
        Dim xmldoc As XElement = XElement.Load(strm)
        strm.Close()
        ' If names repeat, the first match wins. An unknown name gives Nothing.
        Dim el As XElement = (From ell As XElement In xmldoc.Elements
                              Where ell.<Type>.Value = "Mineral" And
                             ell.<Name>.Value = minName Select ell).FirstOrDefault
        Dim spec As SinglePhaseMineral = Nothing
        If el IsNot Nothing Then
            spec = New SinglePhaseMineral(el)
        End If
        Return spec
    End Function
    ''' <summary>
    ''' return a list of instance
    ''' </summary>
    ''' <param name="nameList"></param>
    ''' <returns>a list of instances created from the xml file</returns>
    Public Shared Function getMineralsByName(ByVal nameList As List(Of String)) As List(Of SinglePhaseMineral)
        Dim lst As New List(Of SinglePhaseMineral)
        For Each nm As String In nameList
            ' Unknown names add Nothing, so the result keeps the input's length and order.
            lst.Add(getMineralByName(nm))
        Next
        Return lst
    End Function
    Public Sub New()
    End Sub
    Public Sub New(ByVal xElem As XElement)
        If xElem.<Type>.Value <> "Mineral" Then
            Throw New Exception("Species " & xElem.<Name>.Value & "is not a mineral phase.")
        End If
        Me.Name = xElem.<Name>.Value
        Me.DisplayName = xElem.<Formula>.Value
        Me.MW = xElem.<MolarMass>.Value
        Me.Charge = 0
        Dim els As String = xElem.<Elements>.Value
        Dim elComps As String() = els.Split(")"c)
        Dim elemMol As New Dictionary(Of Element, Double)
        ' The string ends with ")", so the last split piece is empty and is skipped. For example,
        ' "Fe(1)O(1)" splits into "Fe(1", "O(1" and "", giving Fe=1 and O=1.
        For ii As Integer = 0 To elComps.Count - 2
            Dim eleSplit As String() = elComps(ii).Split("("c)                'splitting the element with their stoichiometic number, 
            ' A repeated element has its counts summed. For example, "O(1)H(1)O(2)" gives O=3.
            If elemMol.ContainsKey(PeriodicTable.getElement(eleSplit(0))) Then
                elemMol(PeriodicTable.getElement(eleSplit(0))) = elemMol(PeriodicTable.getElement(eleSplit(0))) + eleSplit(1)
            Else
                elemMol.Add(PeriodicTable.getElement(eleSplit(0)), eleSplit(1))
            End If
        Next
        Me.ElementalComposition = elemMol
        ' Only the first HKF block is used. Without one, thermoProps is Nothing and the reads
        ' below fail.
        Dim thermoProps As XElement = xElem.<Thermo>.<HKF>(0)
        'reading thermo data from xml file
        Me.GibbsEnergyFormation = 0
        ' A missing or unparseable value leaves 0.
        Double.TryParse(thermoProps.<Gf>.Value, Me.GibbsEnergyFormation)
        ' Converts calories to joules (1 cal = 4.184 J). For example, a Gf of -100 becomes -418.4.
        ' Hf and Sr are scaled the same way, but Vr is not.
        Me.GibbsEnergyFormation *= 4.184
        Me.EnthalpyFormation = 0
        Double.TryParse(thermoProps.<Hf>.Value, Me.EnthalpyFormation)
        Me.EnthalpyFormation *= 4.184
        Me.EntropyReference = 0
        Double.TryParse(thermoProps.<Sr>.Value, Me.EntropyReference)
        Me.EntropyReference *= 4.184
        'Retrieving molar volume parameter
        Me.MolarVolume = 0
        Double.TryParse(thermoProps.<Vr>.Value, Me.MolarVolume)

        ' Unlike the TryParse reads above, these conversions throw on a non-numeric value.
        Me.NumPhaseTrans = CInt(thermoProps.<NumPhaseTrans>.Value)
        Me.Tmax = CDbl(thermoProps.<Tmax>.Value)
        Me.HKF_props = New Dictionary(Of Integer, Dictionary(Of String, Double))
        If NumPhaseTrans > 0 Then 'mineral has Cr-Cr and/or Cr-Pr phase transition(s)
            'retrieve parameters if current species has phase transition
            For ii As Integer = 0 To NumPhaseTrans
                Dim tempName As String = "TemperatureRange" & CStr(ii)
                Dim tempRange As List(Of XElement) = (From el As XElement In thermoProps.Elements
                                                      Where el.Name.LocalName = tempName
                                                      Select el).First.Elements.ToList
                Dim tempPropDic As New Dictionary(Of String, Double)
                For Each el As XElement In tempRange
                    ' An unparseable entry is stored as 0. A repeated element name inside one
                    ' range makes Add throw.
                    Dim temp As Double = Nothing
                    Double.TryParse(el.Value, temp)
                    tempPropDic.Add(el.Name.LocalName, temp)
                Next
                HKF_props.Add(ii, tempPropDic)
            Next
        Else 'no phase transition happens to this mineral
            ' Without transitions there is a single range at key 0, read from a, b and c directly
            ' under HKF. A non-numeric value throws here.
            HKF_props.Add(0, New Dictionary(Of String, Double) _
                          From {{HKF_a, thermoProps.<a>.Value},
                                {HKF_b, thermoProps.<b>.Value},
                                {HKF_c, thermoProps.<c>.Value}})
        End If
    End Sub

    Public Overrides Function calcStandardGibbsEnergy(ByVal T As Double, ByVal P As Double) As Double
        ' A value that has already been set is returned for any T and P.
        If Me.standardGibbsIsSet Then
            Return Me.standardGibbs
        End If
        Return HKFCalculator.calcMineralSpecPartialGibbsEnergy(T, P, Me)
    End Function

End Class

Public Class SolidSpecies
    Inherits Chemical
    ''' <summary>
    ''' return 0
    ''' </summary>
    ''' <param name="T">Temperature in Kelvin</param>
    ''' <param name="P">Pressure in bar</param>
    ''' <returns>Standard gibbs energy in kJ per mole</returns>
    Public Overrides Function calcStandardGibbsEnergy(ByVal T As Double, ByVal P As Double) As Double
        If Me.standardGibbsIsSet Then
            Return Me.standardGibbs
        End If
        ' A plain solid contributes 0 unless a value has been set.
        Return 0
    End Function
End Class
End Namespace
