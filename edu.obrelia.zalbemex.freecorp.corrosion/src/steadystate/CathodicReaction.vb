' Models the current of one named cathodic reaction as a function of electrode potential. The
' constructor registers the instance with its SteadyStateModel. Initialize reads pH, temperature,
' concentrations, limiting currents and parameter groups from that model into Erev, io, b and
' ilim, and the evaluation functions use only those four fields. Each reduction current is a Tafel
' current capped by its limiting current, so the smaller of the two dominates.
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Math

Imports edu.obrelia.zalbemex

Namespace steadystate

    Public Class CathodicReaction
        Private m_curvename As String
        Private m_curvetype As String
        Private m_Erev As Double
        Private m_b As Double
        Private m_io As Double
        Private m_ilim As Double
        Private m_PointModel As SteadyStateModel
        Private m_contribution As Double
        Private Constant() As Double
        Property pModel() As SteadyStateModel
            Get
                Return (m_PointModel)
            End Get
            Set(ByVal Value As SteadyStateModel)
                m_PointModel = Value
            End Set
        End Property
        Property Contribution() As Double
            Get
                Return (m_contribution)
            End Get
            Set(ByVal Value As Double)
                m_contribution = Value
            End Set
        End Property
        Property curveName() As String
            Get
                Return (m_curvename)
            End Get
            Set(ByVal Value As String)
                m_curvename = Value
            End Set
        End Property
        ReadOnly Property CurveType() As String
            Get
                Return ("Cathodic")
            End Get
        End Property
        Property Erev() As Double
            Get
                Return (m_Erev)
            End Get
            Set(ByVal Value As Double)
                m_Erev = Value
            End Set
        End Property
        Property b() As Double
            Get
                Return (m_b)
            End Get
            Set(ByVal Value As Double)
                m_b = Value
            End Set
        End Property
        Property io() As Double
            Get
                Return (m_io)
            End Get
            Set(ByVal Value As Double)
                m_io = Value
            End Set
        End Property
        Property ilim() As Double
            Get
                Return (m_ilim)
            End Get
            Set(ByVal Value As Double)
                m_ilim = Value
            End Set
        End Property
        ''' <summary>
        ''' pm must not be null; DeleteCathodicReactionCurve receives this name before the instance
        ''' is added, and Initialize is not called here.
        ''' </summary>
        Public Sub New(ByVal pm As SteadyStateModel, ByVal Name As String)
            MyBase.New()
            pModel = pm
            curveName = Name
            pm.DeleteCathodicReactionCurve(Name)
            pm.AddCathodicReactionCurve(Me)
        End Sub        'Load
        Function Initialize() As Boolean
            Dim Erev, io, b, ilim, exposedToChem As Double
            Dim temp, temp2 As Double
            Dim consEchem As Double
            Const gasConstant As Double = 8.3143
            Const faradayConstant As Double = 96485
            Dim tmpStr(0) As String

            ' An error anywhere in the reads jumps to 1000 before the fields are written, so they
            ' keep their old values and the result is False.
            On Error GoTo 1000
            ' Computed before the Select, so the model's temperature and pH must already be set.
            ' At 293.15 and pH 4 it is -19.1478329*293.15/96485*4, about -0.233 V, and each pH
            ' unit shifts it by about -0.058 V.
            consEchem = -19.1478329 * pModel.temperature / faradayConstant * pModel.pH
            ' Default Tafel slope shared by every case except O2_reduction: about 0.116 V per
            ' decade at 293.15, twice the O2 slope.
            b = 19.1478329 * pModel.temperature / faradayConstant / 0.5
            Select Case m_curvename
                Case "H+_reduction"
                    'For H+ material flux reduction current
                    Dim ioref, Ea As Double
                    ioref = pModel.getParamGroup(m_curvename).getParameter("ioref").getDoubleValue
                    If pModel.isH2S Then ioref = 1 * ioref
                    Ea = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue
                    ' io falls by 10^0.5 per pH unit above 4, so pH 5 gives about 0.316*ioref at
                    ' 293.15, where the temperature factor is 1.
                    exposedToChem = ioref * 10 ^ (-0.5 * (pModel.pH - 4)) * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))

                    Erev = consEchem
                    io = exposedToChem
                    b = b
                    ilim = pModel.getlimitcur_Hplus
                    '------for H2CO3 material flux reduction current
                Case "H2CO3_reduction"
                    Dim ioref, Ea, concH2CO3_ref As Double
                    ioref = pModel.getParamGroup(m_curvename).getParameter("ioref").getDoubleValue
                    Ea = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue
                    concH2CO3_ref = pModel.getParamGroup(m_curvename).getParameter("concref").getDoubleValue
                    If pModel.isH2S Then
                        ioref = (1 / 3) * ioref
                    End If
                    ' Here io grows with pH, as 10^(0.5*(pH - 4)), and with the square root of
                    ' concH2CO3 over concref; four times the reference concentration doubles io.
                    exposedToChem = ioref * ((pModel.concH2CO3 / concH2CO3_ref) ^ 0.5) * 10 ^ (0.5 * (pModel.pH - 4)) * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))

                    Erev = consEchem
                    io = exposedToChem
                    b = b
                    ilim = pModel.getlimitcur_H2CO3

                Case "HAc_reduction"
                    Dim ioref, Ea, concHAc_ref As Double
                    ioref = pModel.getParamGroup(m_curvename).getParameter("ioref").getDoubleValue
                    Ea = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue
                    concHAc_ref = pModel.getParamGroup(m_curvename).getParameter("concref").getDoubleValue
                    If pModel.isH2S Then
                        ioref = 0.2 * ioref
                    End If
                    ' No pH term here: only the square-root concentration ratio and temperature
                    ' scale ioref.
                    exposedToChem = ioref * (pModel.concHAc / concHAc_ref) ^ 0.5 * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    Erev = consEchem
                    io = exposedToChem
                    b = b
                    ilim = pModel.getlimitcur_HAc

                Case "H2O_reduction"
                    Dim ioref_CO2, ioref_H2S, ioref_H2SCO2, Ea, ioref As Double
                    ioref_H2SCO2 = 2.0E-05
                    ioref_H2S = 1.0E-06
                    ioref_CO2 = 1.0E-04
                    ' Each branch below replaces this Ea; if none matches (negative P_CO2),
                    ' exposedToChem stays 0 and io becomes 0.
                    Ea = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue

                    If pModel.isH2S Then
                        ioref = ioref_H2S
                        Ea = 90000
                        ' With H2S, io also falls with concH2S as (concH2S/0.0001)^-0.2; concH2S =
                        ' 0.001 gives 10^-0.2, about 0.631.
                        exposedToChem = ioref * (10 ^ (0.5 * (pModel.pH - 4))) * ((pModel.concH2S / 0.0001) ^ -0.2) * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    ElseIf pModel.isH2S = False And pModel.P_CO2 = 0 Then
                        ioref = ioref_H2SCO2
                        Ea = 30000
                        exposedToChem = ioref * (10 ^ (0.5 * (pModel.pH - 4))) * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    ElseIf pModel.isH2S = False And pModel.P_CO2 > 0 Then
                        ioref = ioref_CO2
                        Ea = 30000
                        exposedToChem = ioref * (10 ^ (0.5 * (pModel.pH - 4))) * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    End If

                    Erev = consEchem
                    io = exposedToChem
                    b = b
                    ' A limiting current of 1e20 makes 1/ilim negligible in getCurrentDensity, so
                    ' water reduction follows the Tafel term alone.
                    ilim = 1.0E+20
                Case "O2_reduction"
                    Dim Ea As Double
                    temp2 = pModel.getParamGroup(m_curvename).getParameter("ioref").getDoubleValue
                    Ea = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue
                    If pModel.isH2S Then temp2 = 0.2 * temp2

                    temp = temp2 * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    ' O2 uses a fixed Erev of 0.5 with no pH term and half the default slope,
                    ' about 0.058 V per decade at 293.15.
                    Erev = 0.5
                    io = temp
                    b = 19.1478329 * pModel.temperature / faradayConstant
                    ilim = pModel.getlimitcur_O2
                    '------for H2S material flux reduction current
                Case "H2S_reduction"
                    Dim ioref, Ea, concH2S_ref As Double
                    ioref = pModel.getParamGroup(m_curvename).getParameter("ioref").getDoubleValue
                    Ea = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue
                    concH2S_ref = pModel.getParamGroup(m_curvename).getParameter("concref").getDoubleValue
                    ' Unlike the other reductions, no H2S-dependent factor scales ioref here.
                    exposedToChem = ioref * ((pModel.concH2S / concH2S_ref) ^ 0.5) * 10 ^ (0.5 * (pModel.pH - 4)) * Exp(-Ea / gasConstant * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    Erev = consEchem
                    io = exposedToChem
                    b = b
                    ilim = pModel.getlimitcur_H2S

                ' Unmatched names leave Erev, io and ilim at 0 and b at the default slope, yet
                ' True is still returned.
                Case Else
                    System.Diagnostics.Trace.WriteLine("Need to read file Reaction_file_template", TraceEventType.Information.ToString)
            End Select

            m_Erev = Erev
            m_io = io
            m_b = b
            m_ilim = ilim
            Initialize = True
            GoTo 2000
1000:
            MsgBox("Loading Reaction " & m_curvename & " failed!")
            Initialize = False
2000:
            Exit Function
        End Function
        'End Load
        Function getCurrentDensity(ByVal potential As Double) As Double
            On Error GoTo 1000
            Dim currentpass As Double
            ' The cathodic Tafel current grows as potential drops below Erev: E = Erev - b gives
            ' 10*io.
            currentpass = m_io * 10 ^ ((m_Erev - potential) / m_b)
            currentpass = currentpass * 1 * 1
            ' Harmonic combination of the Tafel and limiting currents: both equal to 2 give 1, and
            ' a Tafel current far above ilim tends to ilim. An error reaches the empty handler and
            ' returns 0 if nothing was assigned.
            getCurrentDensity = 1 / (1 / currentpass + 1 / m_ilim)
            Exit Function
1000:
        End Function

        ''' <summary>
        ''' Mirror of the anodic sampler: slot 0 stays 0 and slots 1..Npoints run downward from
        ''' maxPotential, so minPotential is never sampled; max 0, min -1 and Npoints 4 give 0,
        ''' -0.25, -0.5, -0.75.
        ''' </summary>
        Function getCurrentDensityArray(ByVal minPotential As Double, ByVal maxPotential As Double, ByVal Npoints As Integer) As Double()
            Dim i As Integer 'Number of points evaluated for curve
            Dim step1 As Double
            Dim temp(Npoints) As Double

            step1 = Abs(maxPotential - minPotential) / Npoints

            For i = 1 To Npoints
                temp(i) = getCurrentDensity(maxPotential - (i - 1) * step1)
            Next i
            Return temp
        End Function

    End Class
End Namespace
