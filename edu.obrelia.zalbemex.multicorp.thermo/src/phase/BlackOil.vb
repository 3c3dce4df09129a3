' Models an oil phase whose density, viscosity and volumetric flow rate are supplied from outside
' rather than computed from an equation of state. Every constructor passes its species data to
' VolatilePhase with the phase type fixed to Oil and then sets the Constant viscosity mode.
' Density and viscosity stay NaN until setDensity and setViscosity are called. The calc functions
' ignore T and P and return these stored values, except that DeadOil mode derives viscosity from
' the stored density and the fluid temperature.
Imports edu.obrelia.zalbemex.multicorp.thermo.chems
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs

Namespace phase
    Public Class BlackOil
        Inherits VolatilePhase

#Region "Constructors"
        Public Sub New()
            ' Starts with no species and no moles; species can be added afterwards through the
            ' base class.
            MyBase.New(New Dictionary(Of VolatileSpecies, Double)(), PhaseTypes.Oil)

            ViscosityCalculation = ViscosityModel.Constant
        End Sub

        Public Sub New(moleDict As Dictionary(Of VolatileSpecies, Double))
            MyBase.New(moleDict, PhaseTypes.Oil)
            ViscosityCalculation = ViscosityModel.Constant
        End Sub

        Public Sub New(chemNames As IEnumerable(Of String))
            MyBase.New(chemNames, PhaseTypes.Oil)
            ViscosityCalculation = ViscosityModel.Constant
        End Sub

        Public Sub New(chemNames As IEnumerable(Of String), moles As IEnumerable(Of Double))
            MyBase.New(chemNames, moles, PhaseTypes.Oil)
            ViscosityCalculation = ViscosityModel.Constant
        End Sub

        Public Sub New(specDict As Dictionary(Of String, Double))
            MyBase.New(specDict, PhaseTypes.Oil)
            ViscosityCalculation = ViscosityModel.Constant
        End Sub

        Public Sub New(chems As VolatileSpecies(), moles As Double())
            MyBase.New(chems, moles, PhaseTypes.Oil)
            ViscosityCalculation = ViscosityModel.Constant
        End Sub
#End Region

#Region "Property and Methods Implementation"
        Public Property VolumetricFlowRate As Double

        ''' <summary>
        ''' NaN marks a density that has not been set yet, and DeadOil viscosity passes that NaN
        ''' through.
        ''' </summary>
        Protected _density As Double = Double.NaN
        Public Overrides ReadOnly Property Density As Double
            Get
                Return _density
            End Get
        End Property

        Public Sub setDensity(rho As Double)
            _density = rho
        End Sub

#End Region

#Region "Viscosity"
        Public Enum ViscosityModel
            Constant
            DeadOil
        End Enum
        Public Property ViscosityCalculation As ViscosityModel
        Public Overrides ReadOnly Property Viscosity As Double
            Get
                ' Constant mode returns whatever setViscosity stored, so the result is NaN until
                ' that call.
                If ViscosityCalculation = ViscosityModel.Constant Then
                    Return _viscosity
                ElseIf ViscosityCalculation = ViscosityModel.DeadOil Then
                    ' Dividing by 1000 gives specific gravity relative to water, and the next line
                    ' converts it to API gravity, 141.5/SG − 131.5; for a density of 850 the
                    ' gravity is 0.85 and the API gravity is about 34.97.
                    Dim den As Double = Me.Density / 1000.0
                    den = 141.5 / den - 131.5

                    Dim T0 As Double = 60
                    ' Converts kelvin to Fahrenheit; with no fluid attached, the temperature
                    ' defaults to 60 °F.
                    If Me.Fluid IsNot Nothing Then T0 = (Me.Fluid.Temperature - 273.15) * 1.8 + 32.0

                    ' The exponent applied to 360/(T+200) is 10^(0.43 + 8.33/API); at API 34.97
                    ' and 60 °F it is about 4.66, and the temperature factor is about 4.55.
                    Dim z As Double = 0.43 + 8.33 / den
                    Dim ans As Double = 10 ^ z
                    Dim z1 As Double = (360 / (T0 + 200)) ^ ans

                    ' At API 34.97 the bracket is about 2.15, so the product is about 9.8, and
                    ' after dividing by 1000 the property returns about 0.0098.
                    Dim Pa_s As Double = (0.32 + 18000000.0 / den ^ 4.53) * z1
                    Return Pa_s / 1000.0
                Else
                    Return Double.NaN
                End If
            End Get
        End Property

        Protected _viscosity As Double = Double.NaN
        Public Overridable Sub setViscosity(visc As Double)
            _viscosity = visc
        End Sub
#End Region

#Region "Functions"
        Public Overrides Function calcDensity(T As Double, P As Double) As Double
            Return Density
        End Function

        Public Overrides Function calcViscosity(T As Double, P As Double) As Double
            Return Viscosity
        End Function

        Public Overrides Function calcVolFlowRate(T As Double, P As Double) As Double
            Return VolumetricFlowRate
        End Function

        Public Overrides Function ToString() As String
            Return "BlackOil"
        End Function
#End Region
    End Class
End Namespace
