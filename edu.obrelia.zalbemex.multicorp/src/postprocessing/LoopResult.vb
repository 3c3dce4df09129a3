' Holds one serializable snapshot of results at a given simulation time. It keeps scalar values
' such as corrosion rate, supersaturation, precipitation rates and corrosion potential, plus depth
' profiles for porosity and pH and per-species concentration and flux arrays. The seven-argument
' constructor fills the time, rate, supersaturation and array fields. The remaining fields,
' including the time step and the FeCO3 and FeS splits, stay at 0 until their properties are set.
' Every property reads or writes its field directly with no checks, and the array properties hand
' out and accept the same array instance, so changes made through a returned array are seen by
' this object.
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.resources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports Microsoft.Office.Interop

Namespace postprocessing
''' <summary>
''' Serialization covers every field, so any field added here must be of a serializable type; Double
''' and Double arrays are.
''' </summary>
<Serializable()> _
Public Class LoopResult

    Dim simulationTime As Double
    Dim corrosionRate As Double
    Dim timeStep As Double
    Dim superSaturation As Double
    Dim superSaturation_FeCO3_FeS As Double()
    Dim superSaturation_FeCO3 As Double
    Dim superSaturation_FeS As Double
    Dim precipitationRate As Double
    Dim precipitationRate_FeCO3 As Double
    Dim precipitationRate_FeS As Double
   
    Dim mPorosity As Double() 'porosity as a function of depth at a certain time
    Dim mCorrosionAllowance As Double
    Dim mOverallCR As Double
    Dim scalingTendency As Double
    ''' <summary>
    ''' This is a jagged array whose outer and inner index meanings are set by whoever builds it;
    ''' this class only stores it and never reads into it.
    ''' </summary>
    Dim specsConcentration As Double()() 'species concentration
    Dim specsFlux As Double()() 'species flux
    Dim corrosionPotential As Double
    Dim pH As Double() 'pH as a function of depth at a certain time

    ''' <summary>
    ''' The four array arguments are stored by reference, so the caller and this object share them.
    ''' Time step, the FeCO3 and FeS splits, the precipitation rates, corrosion allowance, overall
    ''' rate, scaling tendency and potential are left at 0.
    ''' </summary>
    Public Sub New(ByVal simuTime As Double, ByVal corrosionRate As Double, ByVal superSaturation As Double, ByVal porosity As Double(), ByVal pH As Double(), _
    ByVal specConc As Double()(), ByVal specFlux As Double()())
        Me.simulationTime = simuTime
        Me.corrosionRate = corrosionRate
        Me.superSaturation = superSaturation
        Me.mPorosity = porosity
        Me.pH = pH
        Me.specsConcentration = specConc
        Me.specsFlux = specFlux
    End Sub

    ''' <summary>
    ''' Every scalar stays at 0 and every array stays Nothing, so readers of Porosity, PHValue or
    ''' the species arrays must expect Nothing until a value is set.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Property Simulation_Time() As Double
        Get
            Return Me.simulationTime
        End Get
        Set(ByVal value As Double)
            Me.simulationTime = value
        End Set
    End Property

    Public Property Corrosion_Rate() As Double
        Get
            Return Me.corrosionRate
        End Get
        Set(ByVal value As Double)
            Me.corrosionRate = value
        End Set
    End Property

    Public Property Super_Saturation() As Double
        Get
            Return Me.superSaturation
        End Get
        Set(ByVal value As Double)
            Me.superSaturation = value
        End Set
    End Property

    Public Property Super_Saturation_FeCO3() As Double
        Get
            Return Me.superSaturation_FeCO3
        End Get
        Set(ByVal value As Double)
            Me.superSaturation_FeCO3 = value
        End Set
    End Property

    Public Property Super_Saturation_FeS() As Double
        Get
            Return Me.superSaturation_FeS
        End Get
        Set(ByVal value As Double)
            Me.superSaturation_FeS = value
        End Set
    End Property

    Public Property Precipitation_Rate() As Double
        Get
            Return Me.precipitationRate
        End Get
        Set(ByVal value As Double)
            Me.precipitationRate = value
        End Set
    End Property

    Public Property Precipitation_Rate_FeCO3() As Double
        Get
            Return Me.precipitationRate_FeCO3
        End Get
        Set(ByVal value As Double)
            Me.precipitationRate_FeCO3 = value
        End Set
    End Property

    Public Property Precipitation_Rate_FeS() As Double
        Get
            Return Me.precipitationRate_FeS
        End Get
        Set(ByVal value As Double)
            Me.precipitationRate_FeS = value
        End Set
    End Property


    ''' <summary>
    ''' This setter is the only way timeStep gets a value, since neither constructor sets it.
    ''' </summary>
    Public Property Time_Step() As Double
        Get
            Return Me.timeStep
        End Get
        Set(ByVal value As Double)
            Me.timeStep = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored array itself, not a copy, so writing into it changes this result.
    ''' </summary>
    Public Property Porosity() As Double()
        Get
            Return Me.mPorosity
        End Get
        Set(ByVal value As Double())
            Me.mPorosity = value
        End Set
    End Property

    Public Property PHValue() As Double()
        Get
            Return Me.pH
        End Get
        Set(ByVal value As Double())
            Me.pH = value
        End Set
    End Property

    ''' <summary>
    ''' The jagged array is passed by reference both ways. Replacing it here leaves other holders'
    ''' arrays alone, but editing its inner rows changes what every holder sees.
    ''' </summary>
    Public Property Species_Concentration() As Double()()
        Get
            Return Me.specsConcentration
        End Get
        Set(ByVal value As Double()())
            Me.specsConcentration = value
        End Set
    End Property

    Public Property Species_Flux() As Double()()
        Get
            Return Me.specsFlux
        End Get
        Set(ByVal value As Double()())
            Me.specsFlux = value
        End Set
    End Property
    Public Property Corrosion_Allowance() As Double
        Get
            Return Me.mCorrosionAllowance
        End Get
        Set(ByVal value As Double)
            Me.mCorrosionAllowance = value
        End Set
    End Property
    Public Property Overall_CorrosionRate() As Double
        Get
            Return Me.mOverallCR
        End Get
        Set(ByVal value As Double)
            Me.mOverallCR = value
        End Set
    End Property
    Public Property Scaling_Tendency() As Double
        Get
            Return Me.scalingTendency
        End Get
        Set(ByVal value As Double)
            Me.scalingTendency = value
        End Set
    End Property
    Public Property Corrosion_Potential() As Double
        Get
            Return Me.corrosionPotential
        End Get
        Set(ByVal value As Double)
            Me.corrosionPotential = value
        End Set
    End Property

End Class
End Namespace
