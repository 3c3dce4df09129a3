' Models the current of one named anodic reaction as a function of electrode potential. The
' constructor registers the instance with its SteadyStateModel. Initialize then reads temperature,
' concentrations, CO2 pressure and parameter groups from that model into the kinetic fields, and
' getCurrentDensity and getCurrentDensityArray evaluate the curve from those fields. Initialize
' must run first, because b starts at zero and divides the potential in every exponent.
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Math

Imports edu.obrelia.zalbemex

Namespace steadystate

    Public Class AnodicReaction
        'This class contains parameters for model, see "Variables" and functions which allow user to call those functions
        'after set values to parameters by calling Set function
        Private m_curvename As String
        Private m_curvetype As String
        Private m_Erev As Double
        Private m_b As Double
        Private m_io As Double
        Private m_ilim As Double
        Private m_Epas As Double
        Private m_ipas As Double
        Private m_Epit As Double
        Private m_PointModel As SteadyStateModel
        Private m_contribution As Double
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
                Return ("Anodic")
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
        Property Epas() As Double
            Get
                Return (m_Epas)
            End Get
            Set(ByVal Value As Double)
                m_Epas = Value
            End Set
        End Property
        Property ipas() As Double
            Get
                Return (m_ipas)
            End Get
            Set(ByVal Value As Double)
                m_ipas = Value
            End Set
        End Property
        Property Epit() As Double
            Get
                Return (m_Epit)
            End Get
            Set(ByVal Value As Double)
                m_Epit = Value
            End Set
        End Property
        ''' <summary>
        ''' pm is dereferenced at once, so it must not be null; DeleteAnodicReactionCurve receives
        ''' this name before the instance is added.
        ''' </summary>
        Public Sub New(ByVal pm As SteadyStateModel, ByVal Name As String)
            MyBase.New()
            pModel = pm
            curveName = Name
            pm.DeleteAnodicReactionCurve(Name)
            pm.AddAnodicReactionCurve(Me)
        End Sub        'Load
        Function Initialize() As Boolean
            Dim Erev As Double
            Dim io As Double
            Dim b As Double
            Dim ilim As Double
            Dim Epas As Double
            Dim ipas As Double
            Dim Epit As Double
            Dim temp, temp2 As Double
            Dim tmpStr(0) As String

            ' An error jumps to 1000 before the field assignments, so the fields keep their
            ' previous values, a message box appears and the result is False.
            On Error GoTo 1000
            Select Case m_curvename
                Case "Iron_dissolution"
                    Dim io_ref, Ea, Rs, theta0, beta As Double
                    io_ref = 1555440983
                    Ea = 4
                    Rs = 3.83
                    theta0 = 3500000
                    beta = 2.95

                    ' With H2S the io prefactor is theta0*concHS/(1 + theta0*concHS)/beta, rising
                    ' from 0 toward 1/beta; theta0*concHS = 1 gives 0.5/2.95, about 0.169.
                    If pModel.isH2S Then
                        temp = 1 / beta * (theta0 * pModel.concHS / (1 + theta0 * pModel.concHS))
                        temp2 = temp
                    Else
                        ' Without H2S the prefactor comes from bisection on the OH concentration
                        ' when CO2 pressure is zero, and is 1 when it is positive.
                        If pModel.isH2S = False And pModel.P_CO2 = 0 Then
                            temp = getioref(0.0000001, 0.25, pModel.concOH, io_ref, Ea, Rs)
                            temp2 = temp
                        ElseIf pModel.isH2S = False And pModel.P_CO2 > 0 Then
                            temp2 = 1
                        End If
                    End If
                    Dim actEg_temp As Double 'joule per mole
                    actEg_temp = pModel.getParamGroup(m_curvename).getParameter("ActivEnergy").getDoubleValue
                    ' Temperature correction against 20 + 273.15, so pModel.temperature must be on
                    ' the same absolute scale; the factor is 1 at 293.15 and above 1 beyond it for
                    ' a positive activation energy.
                    io = temp2 * 1 * Exp(-actEg_temp / 8.3143 * (1 / pModel.temperature - 1 / (20 + 273.15)))
                    Erev = -0.488
                    ' At 293.15 this is about 0.0388 V per decade: the current grows tenfold for
                    ' each 0.0388 V above Erev.
                    b = 19.1478329 * pModel.temperature / 96485 / 1.5
                    Epas = 0
                    ipas = 0
                    Epit = 0
                    ' Zero means unset; 1000 keeps every potential below 1000 out of the
                    ' passivation and pitting branches of getCurrentDensity.
                    If Epas = 0 Then Epas = 1000
                    If Epit = 0 Then Epit = 1000
                ' Other names leave the locals at 0, so every field is reset to 0, yet True is
                ' still returned.
                Case Else
                    System.Diagnostics.Trace.WriteLine("Need to read file Reaction_file_template", TraceEventType.Information.ToString)
            End Select

            m_Erev = Erev
            m_io = io
            m_b = b
            m_ilim = ilim
            m_Epas = Epas
            m_ipas = ipas
            m_Epit = Epit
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
            Dim currentpass, iss, deltaipass, K1, K2, fraction As Double
            ' An error reaches the empty handler, and the caller gets whatever value was assigned
            ' so far, 0 if none.
            On Error GoTo 1000
            currentpass = m_io * 10 ^ ((potential - m_Erev) / m_b)
            ' Above Epas, deltaipass falls from 1 toward 0, shifting the result from the Tafel
            ' current to ipas; the guard also keeps the base of the 2.5 power positive.
            If potential > m_Epas Then
                deltaipass = Exp(-50000 * (potential - m_Epas) ^ 2.5)
            Else
                deltaipass = 1
            End If
            ' Below Epit, fraction is 1, so iss, still 0, drops out of the sum.
            If potential > m_Epit Then
                iss = m_ipas * 10 ^ ((potential - m_Epit) / m_b)
                K1 = 1 / m_b
                K2 = Exp(K1 * (potential - m_Epit) ^ 2.5)
                fraction = K2 / (1 + K2)
            Else
                fraction = 1
            End If
            getCurrentDensity = fraction * (deltaipass * currentpass + (1 - deltaipass) * m_ipas) + (1 - fraction) * iss
            getCurrentDensity = getCurrentDensity * 1 * 1 'r_e * A_e/A_s
            Exit Function
1000:
        End Function

        ''' <summary>
        ''' Fills slots 1..Npoints of an Npoints + 1 array, with slot 0 left at 0, using potentials
        ''' rising from minPotential; maxPotential itself is never sampled. For example, min -1, max
        ''' 0 and Npoints 4 give -1, -0.75, -0.5, -0.25.
        ''' </summary>
        Function getCurrentDensityArray(minPotential As Double, maxPotential As Double, Npoints As Integer) As Double()
            Dim i As Integer
            Dim step1 As Double
            Dim temp(Npoints) As Double

            step1 = Abs(maxPotential - minPotential) / Npoints

            For i = 1 To Npoints
                temp(i) = getCurrentDensity(minPotential + (i - 1) * step1)
            Next i
            Return temp
        End Function

        ''' <summary>
        ''' Bisection for a root of K*conc - a*x/(1 - a*x)*exp(-f*a*x) between io1 and io2: matching
        ''' signs at the lower end and the midpoint move the lower end up, otherwise the upper end
        ''' moves down. It stops when |lower-end value|/conc &lt; 0.1 and returns the last midpoint,
        ''' so conc must be nonzero.
        ''' </summary>
        Private Function getioref(ByVal io1 As Double, ByVal io2 As Double, ByVal conc As Double, ByVal K As Double, ByVal a As Double, ByVal f As Double) As Double
            Dim ioold, tmp1, tmp2 As Double

            Do
                ioold = io1
                tmp1 = K * conc - a * ioold / (1 - a * ioold) * Exp(-f * a * ioold)
                ioold = (io1 + io2) / 2

                tmp2 = K * conc - a * ioold / (1 - a * ioold) * Exp(-f * a * ioold)
                If tmp1 * tmp2 > 0 Then
                    io1 = ioold
                    io2 = io2
                Else
                    io2 = ioold
                End If
            Loop While Not Abs(tmp1) / conc < 0.1
            getioref = ioold

        End Function
    End Class
End Namespace
