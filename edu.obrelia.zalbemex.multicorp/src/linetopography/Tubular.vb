' Models well tubulars, tubing and casing, whose inside and outside diameters are kept in meters
' and are either filled from built-in API 5CT size and weight tables or entered by hand. The
' abstract base holds the selections, option lists, depths and view properties that convert to the
' selected unit system, while subclasses supply the table lookups through four overridable
' functions. A caller picks SpecType, sets SpecifiedDiameter before Weight because the weight
' setter may validate against the current diameter, and then calls calculateTubular to refresh
' option lists and look up ID and OD. The group classes wrap lists of each kind for XML
' serialization.
Imports edu.obrelia.zalbemex.util.units
Imports System.Xml.Serialization

Namespace linetopography
    ''' <summary>
    ''' Shared base for tubing and casing; the string "[Select]" acts as the nothing-chosen marker
    ''' in the diameter, weight and both option lists, and every method below compares against that
    ''' exact literal.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class AbstractTubular
        ''' <summary>
        ''' User description of tubular (identifier label)
        ''' Default value = "?"
        ''' </summary>
        Public Property TubularType As String = "?"
        ''' <summary>
        ''' Diameter specification used during calculation
        ''' Default value = "[Select]"
        ''' </summary>
        Private _specedDiam As String = "[Select]"
        ''' <summary>
        ''' Stores the value as given; neither the weight options nor ID and OD follow until
        ''' calculateTubular runs.
        ''' </summary>
        Property SpecifiedDiameter As String
            Get
                Return _specedDiam
            End Get
            Set(value As String)
                _specedDiam = value
            End Set
        End Property
        ''' <summary>
        ''' Default value = "[Select]"
        ''' </summary>
        Private _specedDiamOptions() As String = {"[Select]"}
        ''' <summary>
        ''' Returns the backing array itself, which holds only the placeholder until
        ''' calculateTubular or clearDiamInputs replaces it.
        ''' </summary>
        ReadOnly Property DiamOptions() As String()
            Get
                Return _specedDiamOptions
            End Get
        End Property
        ''' <summary>
        ''' Default value = "[Select]"
        ''' </summary>
        Private _weight As String = "[Select]" 'With casing, weight specifications also contain grade, etc which is used to determine valid range of p
        Property Weight As String
            Get
                Return _weight
            End Get
            Set(value As String)
                ' The subclass decides what is accepted: Tubing keeps the value only if it is
                ' listed for the current SpecifiedDiameter and otherwise stores "[Select]", while
                ' Casing stores it unchanged, so for tubing the diameter must be set first.
                _weight = getValidWeight(value)
            End Set
        End Property
        ''' <summary>
        ''' Default value = "[Select]"
        ''' </summary>
        Private _weightOptions() As String = {"[Select]"}
        ReadOnly Property WeightOptions() As String()
            Get
                Return _weightOptions
            End Get
        End Property
        ''' <summary>
        ''' Inside diameter (unit=position (m))
        ''' </summary>
        Property ID As Double
        ''' <summary>
        ''' Inside diameter in view unit
        ''' </summary>
        ''' <returns></returns>
        <XmlIgnore>
        Property IDView As Double
            Get
                ' Stored ID stays in meters; the view value is in the selected unit system's
                ' SmallLength unit and is converted back on each set.
                Return UnitSystem.SelectedUnitSystem.SmallLength.convertFrom(ID, Unit.METER)
            End Get
            Set(value As Double)
                ID = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.SmallLength)
            End Set
        End Property
        ''' <summary>
        ''' Outside diameter (unit=position (m))
        ''' </summary>
        Property OD As Double
        ''' <summary>
        ''' Outside diameter in view unit
        ''' </summary>
        ''' <returns></returns>
        <XmlIgnore>
        Property ODView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.SmallLength.convertFrom(OD, Unit.METER)
            End Get
            Set(value As Double)
                OD = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.SmallLength)
            End Set
        End Property
        <XmlIgnore>
        ReadOnly Property Thickness As Double
            Get
                ' Wall thickness as half the diameter difference, in meters; for 2-7/8 tubing at
                ' 8.6 the table gives OD 0.07303 and ID 0.05739, so thickness is 0.00782.
                Return (OD - ID) / 2
            End Get
        End Property
        ''' <summary>
        ''' Returns the tubular to an unselected state. SpecifiedDiameter is reset before Weight, so
        ''' for Tubing the weight check looks up weights for "[Select]", gets only {"[Select]"}, and
        ''' the placeholder is accepted.
        ''' </summary>
        Public Sub clearDiamInputs()
            ID = 0
            OD = 0
            SpecifiedDiameter = "[Select]"
            Weight = "[Select]"
            _weightOptions = {"[Select]"}
            ' Under API 5CT the size list is rebuilt from the tables so a new choice can be made;
            ' in manual mode only the placeholder remains.
            If _specType = TubularSpecTypes.API_5CT Then
                _specedDiamOptions = getTubularLabelSizes()
            Else
                _specedDiamOptions = {"[Select]"}
            End If
        End Sub
        ''' <summary>
        ''' Wall thickness in view unit
        ''' </summary>
        ''' <returns></returns>
        <XmlIgnore>
        ReadOnly Property ThicknessView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.SmallLength.convertFrom(Thickness, Unit.METER)
            End Get
        End Property
        ''' <summary>
        ''' Units = m
        ''' </summary>
        Property StartDepth As Double
        <XmlIgnore>
        Property StartDepthView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.Length.convertFrom(StartDepth, Unit.METER)
            End Get
            Set(value As Double)
                StartDepth = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.Length)
            End Set
        End Property
        ''' <summary>
        ''' Units = m
        ''' </summary>
        Property EndDepth As Double
        <XmlIgnore>
        Property EndDepthView As Double
            Get
                Return UnitSystem.SelectedUnitSystem.Length.convertFrom(EndDepth, Unit.METER)
            End Get
            Set(value As Double)
                EndDepth = Unit.METER.convertFrom(value, UnitSystem.SelectedUnitSystem.Length)
            End Set
        End Property
        <XmlIgnore>
        ReadOnly Property LengthView As Double
            Get
                ' Computed from the two view depths, so the result is in the selected Length unit
                ' rather than meters.
                Return (EndDepthView - StartDepthView)
            End Get
        End Property

        Public Enum TubularSpecTypes
            API_5CT
            Manual
        End Enum
        ''' <summary>
        ''' Default value = API 5CT
        ''' </summary>
        Private _specType As TubularSpecTypes = TubularSpecTypes.API_5CT
        ''' <summary>
        ''' Changing the spec type does not refresh option lists or diameters; callers follow with
        ''' calculateTubular or clearDiamInputs.
        ''' </summary>
        Public Property SpecType() As TubularSpecTypes
            Get
                Return _specType
            End Get
            Set(ByVal value As TubularSpecTypes)
                _specType = value
            End Set
        End Property
        ''' <summary>
        ''' Refreshes derived data in order: size options, then weight options for the chosen size,
        ''' then ID and OD for the chosen size and weight. If no size is chosen the previous weight
        ''' options are left in place, and in manual mode nothing changes, so hand-entered ID and OD
        ''' are kept.
        ''' </summary>
        Public Sub calculateTubular()
            If _specType = TubularSpecTypes.API_5CT Then
                _specedDiamOptions = getTubularLabelSizes()
                Dim size As String = _specedDiam
                If size <> "[Select]" Then
                    _weightOptions = getTubularWeightsBySize(size)
                End If
                Dim wt As String = _weight
                If wt <> "[Select]" Then
                    ' Looks up the row matching both strings; for example "7" with "32" on Casing
                    ' yields OD 0.1778 m and ID 0.15478 m.
                    Dim dimDict = getTubularDimensionsBySizeWeight(size, wt)
                    ' An empty result means no table row matched, for instance when size is still
                    ' "[Select]", and ID and OD keep their previous values.
                    If dimDict.Count > 0 Then
                        If dimDict.ContainsKey(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_OD) Then
                            OD = dimDict(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_OD)
                        End If
                        If dimDict.ContainsKey(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_ID) Then
                            ID = dimDict(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_ID)
                        End If
                    End If
                End If
            ElseIf _specType = TubularSpecTypes.Manual Then
            End If
        End Sub
        ''' <summary>
        ''' Valid only when both diameters are positive numbers; NaN and zero, as left by
        ''' clearDiamInputs, both fail.
        ''' </summary>
        ReadOnly Property IsValid As Boolean
            Get
                Dim idValid As Boolean = Not Double.IsNaN(ID) AndAlso ID > 0.0
                Dim odValid As Boolean = Not Double.IsNaN(OD) AndAlso OD > 0.0
                Return idValid And odValid
            End Get
        End Property

        ''' <summary>
        ''' Produces a label: under API 5CT, text such as Tubing: 2-7/8" 8.6#, or "Unknown
        ''' Dimensions" with no weight part when size is unset, or the size followed by "Unknown
        ''' Weight"; otherwise ID and OD in the selected SmallLength unit with three significant
        ''' digits.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim text As String = Me.TubularType + ": "
            Dim spec As String = ""

            If _specType = TubularSpecTypes.API_5CT Then
                ' flag stops the weight part from being appended once the size is unknown.
                Dim flag As Boolean = True
                If _specedDiam <> "[Select]" Then
                    spec &= Me._specedDiam & """ "
                Else
                    flag = False
                    spec = "Unknown Dimensions"
                End If
                If flag Then
                    If _weight <> "[Select]" Then
                        spec &= Me._weight & "#"
                    Else
                        spec &= "Unknown Weight"
                    End If
                End If

            Else
                Dim idValue = UnitSystem.SelectedUnitSystem.SmallLength.convertFrom(Me.ID, Unit.METER)
                Dim odValue = UnitSystem.SelectedUnitSystem.SmallLength.convertFrom(Me.OD, Unit.METER)
                Dim unitName = UnitSystem.SelectedUnitSystem.SmallLength.getName

                ' G3 keeps three significant digits, so 57.39 prints as 57.4.
                spec = String.Format("{0} {1} ID, ", idValue.ToString("G3"), unitName)
                spec &= String.Format("{0} {1} OD", odValue.ToString("G3"), unitName)

            End If
            text &= spec
            Return text
        End Function

        ''' <summary>
        ''' Hooks used by the Weight setter, clearDiamInputs and calculateTubular. In both
        ''' subclasses the option lists start with "[Select]" and the dimension dictionary holds the
        ''' TUBULAR_OD and TUBULAR_ID keys in meters, or nothing when no row matches.
        ''' </summary>
        Public MustOverride Function getValidWeight(ByVal weight As String) As String
        Public MustOverride Function getTubularLabelSizes() As String()
        Public MustOverride Function getTubularWeightsBySize(ByVal size As String) As String()
        Public MustOverride Function getTubularDimensionsBySizeWeight(ByVal size As String, ByVal weight As String) As Dictionary(Of String, Double)
    End Class

    ''' <summary>
    ''' Tubing with lookups against its own API 5CT tables; the constructor sets the label shown by
    ''' ToString.
    ''' </summary>
    <Serializable()>
    Public Class Tubing
        Inherits AbstractTubular
        Public Sub New()
            Me.TubularType = "Tubing"
        End Sub
        ''' <summary>
        ''' Checks against the weights listed for the current SpecifiedDiameter; with "2-7/8" set,
        ''' "8.6" is kept while "32" becomes "[Select]". An unknown diameter gives only the
        ''' placeholder, so any real weight is replaced.
        ''' </summary>
        Public Overrides Function getValidWeight(ByVal weight As String) As String
            Dim aa = getTubularWeightsBySize(Me.SpecifiedDiameter)
            If aa.Contains(weight) Then
                Return weight
            Else
                Return "[Select]"
            End If
        End Function

        ''' <summary>
        ''' Builds 2-7/8 tubing at 8.6 from surface to 3048 m. The diameter is set before the weight
        ''' because the weight setter validates against it, and calculateTubular then fills OD
        ''' 0.07303 m and ID 0.05739 m.
        ''' </summary>
        Public Shared Function getDefaultTubing(ByVal well As Well) As Tubing

            Dim tub As New Tubing
            tub.StartDepth = 0
            tub.EndDepth = 3048
            tub.SpecifiedDiameter = "2-7/8"
            tub.Weight = "8.6"
            tub.calculateTubular()
            Return tub
        End Function

        ''' <summary>
        ''' Parallel tables: the same index in each array describes one size and weight row, so the
        ''' arrays must keep equal length and matching order. Each size repeats once per available
        ''' weight.
        ''' </summary>
        Friend Shared _API_5CT_tubing_OD_in() As Double = {1.05, 1.05, 1.315, 1.315, 1.66, 1.66, 1.66, 1.9, 1.9, 1.9, 1.9, 1.9, 2.063, 2.063, 2.375, 2.375, 2.375, 2.375, 2.375, 2.875, 2.875, 2.875, 2.875, 2.875, 2.875, 3.5, 3.5, 3.5, 3.5, 3.5, 3.5, 3.5, 4.0, 4.0, 4.0, 4.0, 4.0, 4.0, 4.5, 4.5, 4.5, 4.5, 4.5, 4.5, 4.5}
        Friend Shared _API_5CT_tubing_weights() As Double = {1.14, 1.48, 1.7, 2.19, 2.09, 2.3, 3.03, 2.4, 2.75, 3.65, 4.42, 5.15, 3.24, 4.5, 4.0, 4.6, 5.8, 6.6, 7.35, 6.4, 7.8, 8.6, 9.35, 10.5, 11.5, 7.7, 9.2, 10.2, 12.7, 14.3, 15.5, 17.0, 9.5, 10.7, 13.2, 16.1, 18.9, 22.2, 12.6, 15.2, 17.0, 18.9, 21.5, 23.7, 26.1}
        Friend Shared _API_5CT_tubing_OD_mm() As Double = {26.67, 26.67, 33.4, 33.4, 42.16, 42.16, 42.16, 48.26, 48.26, 48.26, 48.26, 48.26, 52.4, 52.4, 60.33, 60.33, 60.33, 60.33, 60.33, 73.03, 73.03, 73.03, 73.03, 73.03, 73.03, 88.9, 88.9, 88.9, 88.9, 88.9, 88.9, 88.9, 101.6, 101.6, 101.6, 101.6, 101.6, 101.6, 114.3, 114.3, 114.3, 114.3, 114.3, 114.3, 114.3}
        Friend Shared _API_5CT_tubing_thickness_mm() As Double = {2.87, 3.91, 3.38, 4.55, 3.18, 3.56, 4.85, 3.18, 3.68, 5.08, 6.35, 7.62, 3.96, 5.72, 4.24, 4.83, 6.45, 7.49, 8.53, 5.51, 7.01, 7.82, 8.64, 9.96, 11.18, 5.49, 6.45, 7.34, 9.52, 10.92, 12.09, 13.46, 5.74, 6.65, 8.38, 10.54, 12.7, 15.49, 6.88, 8.56, 9.65, 10.92, 12.7, 14.22, 16.0}
        Friend Shared _API_5CT_tubing_OD_symbols() As String = {"1.05", "1.05", "1.315", "1.315", "1.66", "1.66", "1.66", "1.9", "1.9", "1.9", "1.9", "1.9", "2.063", "2.063", "2-3/8", "2-3/8", "2-3/8", "2-3/8", "2-3/8", "2-7/8", "2-7/8", "2-7/8", "2-7/8", "2-7/8", "2-7/8", "3-1/2", "3-1/2", "3-1/2", "3-1/2", "3-1/2", "3-1/2", "3-1/2", "4", "4", "4", "4", "4", "4", "4-1/2", "4-1/2", "4-1/2", "4-1/2", "4-1/2", "4-1/2", "4-1/2"}
        ''' <summary>
        ''' Distinct size symbols in first-seen table order after the placeholder, e.g. "[Select]",
        ''' "1.05", "1.315", and so on.
        ''' </summary>
        Public Overrides Function getTubularLabelSizes() As String()
            Dim unique As New List(Of String)
            unique.Add("[Select]")
            For Each s In _API_5CT_tubing_OD_symbols
                If Not unique.Contains(s) Then unique.Add(s)
            Next
            Return unique.ToArray
        End Function
        ''' <summary>
        ''' Collects, in table order, every weight listed for the size, converted with CStr;
        ''' getTubularDimensionsBySizeWeight uses the same conversion, so these strings match
        ''' lookups. An unknown size returns only "[Select]".
        ''' </summary>
        Public Overrides Function getTubularWeightsBySize(ByVal size As String) As String()
            Dim uniqueWt As New List(Of String)
            uniqueWt.Add("[Select]")
            For i = 0 To _API_5CT_tubing_OD_symbols.Length - 1
                If _API_5CT_tubing_OD_symbols(i) = size Then
                    uniqueWt.Add(CStr(_API_5CT_tubing_weights(i)))
                End If
            Next
            Return uniqueWt.ToArray
        End Function
        ''' <summary>
        ''' Only the first row matching both size and weight is used; Exit For also keeps a second
        ''' Add of the same key from throwing. ID is OD minus two wall thicknesses, and millimeters
        ''' are divided by 1000 to give meters.
        ''' </summary>
        Public Overrides Function getTubularDimensionsBySizeWeight(ByVal size As String, ByVal weight As String) As Dictionary(Of String, Double)
            'For a given size/weight, get the associated OD/ID if it is valid
            Dim dict As New Dictionary(Of String, Double)
            For i = 0 To _API_5CT_tubing_OD_symbols.Count - 1

                If _API_5CT_tubing_OD_symbols(i) = size And CStr(_API_5CT_tubing_weights(i)) = weight Then
                    Dim od_mm = _API_5CT_tubing_OD_mm(i)
                    Dim thickness_mm = _API_5CT_tubing_thickness_mm(i)
                    dict.Add(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_OD, od_mm / 1000)
                    dict.Add(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_ID, (od_mm - 2 * thickness_mm) / 1000)
                    Exit For
                End If
            Next
            Return dict
        End Function

    End Class

    ''' <summary>
    ''' Wrapper for XML serialization; XmlArrayItem names Tubing as the element type, and the empty
    ''' constructor lets XmlSerializer create it, leaving TubingList Nothing until filled.
    ''' </summary>
    Public Class TubingGroup
        <XmlArrayItem(Type:=GetType(Tubing))>
        Public Property TubingList As List(Of Tubing)
        Public Sub New(ByVal tubeList As IEnumerable(Of Tubing))
            Me.TubingList = tubeList.ToList
        End Sub
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Casing with lookups against its own API 5CT tables, defaulting to a production casing.
    ''' </summary>
    <Serializable()>
    Public Class Casing
        Inherits AbstractTubular
        ''' <summary>
        ''' Any weight string is kept, so casing weight may be set before the diameter; a weight
        ''' absent from the table only produces an empty lookup in calculateTubular.
        ''' </summary>
        Public Overrides Function getValidWeight(ByVal weight As String) As String
            'Application of weight to casing is to narrow down choices based on a grade, which differs from tubing
            Return weight
        End Function
        'Type of casing: conductor, surface, intermediate, production
        Public Enum Casings
            Conductor
            Surface
            Intermediate
            Production
        End Enum
        Property CasingType As Casings

        Public Sub New()
            Me.CasingType = Casings.Production
            Me.TubularType = "Casing"
        End Sub
        ''' <summary>
        ''' Builds 7-inch casing at 32 from surface to 3352.8 m; calculateTubular then finds the
        ''' matching row and sets OD 0.1778 m and ID 0.15478 m.
        ''' </summary>
        Public Shared Function getDefaultCasing(ByVal well As Well) As Casing
            Dim cas As New Casing
            cas.StartDepth = 0
            cas.EndDepth = 3352.8
            cas.SpecType = Casing.TubularSpecTypes.API_5CT
            cas.SpecifiedDiameter = "7"
            cas.Weight = "32"
            cas.calculateTubular()
            Return cas
        End Function
        ''' <summary>
        ''' Same parallel-table layout as the tubing arrays; the index ties size symbol, weight, OD
        ''' and wall thickness together, and some sizes such as "7-3/4" have a single row.
        ''' </summary>
        Friend Shared _API_5CT_casing_OD_in() As Double = {4.5, 4.5, 4.5, 4.5, 4.5, 5, 5, 5, 5, 5, 5, 5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 5.5, 6.625, 6.625, 6.625, 6.625, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7.625, 7.625, 7.625, 7.625, 7.625, 7.625, 7.625, 7.625, 7.625, 7.625, 7.75, 8.625, 8.625, 8.625, 8.625, 8.625, 8.625, 8.625, 9.625, 9.625, 9.625, 9.625, 9.625, 9.625, 9.625, 9.625, 9.625, 9.625, 9.625, 10.75, 10.75, 10.75, 10.75, 10.75, 10.75, 10.75, 10.75, 10.75, 10.75, 11.75, 11.75, 11.75, 11.75, 11.75, 11.75, 13.375, 13.375, 13.375, 13.375, 13.375, 16.0, 16.0, 16.0, 16.0, 18.625, 20.0, 20.0, 20.0}
        Friend Shared _API_5CT_casing_weights() As Double = {9.5, 10.5, 11.6, 13.5, 15.1, 11.5, 13.0, 15.0, 18.0, 21.4, 23.2, 24.1, 14.0, 15.5, 17.0, 20.0, 23.0, 26.8, 29.7, 32.6, 35.3, 38.0, 40.5, 43.1, 20.0, 24.0, 28.0, 32.0, 17.0, 20.0, 23.0, 26.0, 29.0, 32.0, 35.0, 38.0, 42.7, 46.4, 50.1, 53.6, 57.1, 24.0, 26.4, 29.7, 33.7, 39.0, 42.8, 45.3, 47.1, 51.2, 55.3, 46.1, 24.0, 28.0, 32.0, 36.0, 40.0, 44.0, 49.0, 32.3, 36.0, 40.0, 43.5, 47.0, 53.5, 58.4, 59.4, 64.9, 70.3, 75.6, 32.75, 40.5, 45.5, 51.0, 55.5, 60.7, 65.7, 73.2, 79.2, 85.3, 42.0, 47.0, 54.0, 60.0, 65.0, 71.0, 48.0, 54.5, 61.0, 68.0, 72.0, 65.0, 75.0, 84.0, 109.0, 87.5, 94.0, 106.5, 133.0}
        Friend Shared _API_5CT_casing_OD_mm() As Double = {114.3, 114.3, 114.3, 114.3, 114.3, 127.0, 127.0, 127.0, 127.0, 127.0, 127.0, 127.0, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 139.7, 168.28, 168.28, 168.28, 168.28, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 177.8, 193.68, 193.68, 193.68, 193.68, 193.68, 193.68, 193.68, 193.68, 193.68, 193.68, 196.85, 219.08, 219.08, 219.08, 219.08, 219.08, 219.08, 219.08, 244.48, 244.48, 244.48, 244.48, 244.48, 244.48, 244.48, 244.48, 244.48, 244.48, 244.48, 273.05, 273.05, 273.05, 273.05, 273.05, 273.05, 273.05, 273.05, 273.05, 273.05, 298.45, 298.45, 298.45, 298.45, 298.45, 298.45, 339.73, 339.73, 339.73, 339.73, 339.73, 406.4, 406.4, 406.4, 406.4, 473.08, 508.0, 508.0, 508.0}
        Friend Shared _API_5CT_casing_thickness_mm() As Double = {5.21, 5.69, 6.35, 7.37, 8.56, 5.59, 6.43, 7.52, 9.19, 11.1, 12.14, 12.7, 6.2, 6.98, 7.72, 9.17, 10.54, 12.7, 14.27, 15.88, 17.45, 19.05, 20.62, 22.22, 7.32, 8.94, 10.59, 12.06, 5.87, 6.91, 8.05, 9.19, 10.36, 11.51, 12.65, 13.72, 15.88, 17.45, 19.05, 20.62, 22.22, 7.62, 8.33, 9.52, 10.92, 12.7, 14.27, 15.11, 15.88, 17.45, 19.05, 15.11, 6.71, 7.72, 8.94, 10.16, 11.43, 12.7, 14.15, 7.92, 8.94, 10.03, 11.05, 11.99, 13.84, 15.11, 15.47, 17.07, 18.64, 20.24, 7.09, 8.89, 10.16, 11.43, 12.57, 13.84, 15.11, 17.07, 18.64, 20.24, 8.46, 9.53, 11.05, 12.42, 13.56, 14.78, 8.38, 9.65, 10.92, 12.19, 13.06, 9.53, 11.13, 12.57, 16.66, 11.05, 11.13, 12.7, 16.13}
        Friend Shared _API_5CT_casing_OD_symbols() As String = {"4-1/2", "4-1/2", "4-1/2", "4-1/2", "4-1/2", "5", "5", "5", "5", "5", "5", "5", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "5-1/2", "6-5/8", "6-5/8", "6-5/8", "6-5/8", "7", "7", "7", "7", "7", "7", "7", "7", "7", "7", "7", "7", "7", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-5/8", "7-3/4", "8-5/8", "8-5/8", "8-5/8", "8-5/8", "8-5/8", "8-5/8", "8-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "9-5/8", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "10-3/4", "11-3/4", "11-3/4", "11-3/4", "11-3/4", "11-3/4", "11-3/4", "13-3/8", "13-3/8", "13-3/8", "13-3/8", "13-3/8", "16", "16", "16", "16", "18-5/8", "20", "20", "20"}
        ''' <summary>
        ''' Same distinct-size logic as Tubing over the casing symbols, beginning "[Select]",
        ''' "4-1/2", "5".
        ''' </summary>
        Public Overrides Function getTubularLabelSizes() As String()
            Dim unique As New List(Of String)
            unique.Add("[Select]")
            For Each s In _API_5CT_casing_OD_symbols
                If Not unique.Contains(s) Then unique.Add(s)
            Next
            Return unique.ToArray
        End Function
        ''' <summary>
        ''' For "7" this yields "[Select]" followed by the thirteen weights from 17 to 57.1 in table
        ''' order.
        ''' </summary>
        Public Overrides Function getTubularWeightsBySize(ByVal size As String) As String()
            Dim uniqueWt As New List(Of String)
            uniqueWt.Add("[Select]")
            For i = 0 To _API_5CT_casing_OD_symbols.Length - 1
                If _API_5CT_casing_OD_symbols(i) = size Then
                    uniqueWt.Add(CStr(_API_5CT_casing_weights(i)))
                End If
            Next
            Return uniqueWt.ToArray
        End Function
        Public Overrides Function getTubularDimensionsBySizeWeight(ByVal size As String, ByVal weight As String) As Dictionary(Of String, Double)
            'For a given size/weight, get the associated OD/ID if it is valid
            Dim dict As New Dictionary(Of String, Double)
            For i = 0 To _API_5CT_casing_OD_symbols.Count - 1

                ' With size "7" and weight "32", the row has OD 177.8 mm and wall 11.51 mm, giving
                ' ID 154.78 mm, stored as 0.1778 and 0.15478 m.
                If _API_5CT_casing_OD_symbols(i) = size And CStr(_API_5CT_casing_weights(i)) = weight Then
                    Dim od_mm = _API_5CT_casing_OD_mm(i)
                    Dim thickness_mm = _API_5CT_casing_thickness_mm(i)
                    dict.Add(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_OD, od_mm / 1000)
                    dict.Add(edu.obrelia.zalbemex.modeling.globalresources.NameList.TUBULAR_ID, (od_mm - 2 * thickness_mm) / 1000)
                    Exit For
                End If
            Next
            Return dict
        End Function
    End Class

    ''' <summary>
    ''' Serialization wrapper for casings, built the same way as TubingGroup.
    ''' </summary>
    Public Class CasingGroup
        <XmlArrayItem(Type:=GetType(Casing))>
        Public Property CasingList As List(Of Casing)
        Public Sub New(ByVal caseList As IEnumerable(Of Casing))
            Me.CasingList = caseList.ToList
        End Sub
        Public Sub New()

        End Sub
    End Class
End Namespace
