' Holds process-wide thermodynamic settings as shared state: physical constants, reference and
' standard conditions, and the active equation of state, activity coefficient model and property
' calculators. A mode, gated by a member flag, chooses which models are installed; changing the
' mode reinstalls them through updateModelWithMode. The shared constructor runs that method once
' after all shared initializers, so the starting Limited mode overrides the initial values of
' WaterCalculator and UsingMSE. Other code reads the shared properties directly and can call
' checkAccess to require particular modes.
Imports edu.obrelia.zalbemex.multicorp.thermo.calcs
Imports edu.obrelia.zalbemex.multicorp.thermo.electrolyte
Imports edu.obrelia.zalbemex.multicorp.thermo.eos
Imports edu.obrelia.zalbemex.multicorp.thermo.exceptions
Imports edu.obrelia.zalbemex.multicorp.thermo.props


<Serializable>
Public Class ThermoModel

    ''' <summary>
    ''' universal gas constant in J/mol/K
    ''' </summary>
    Public Const R_JmolK As Double = 8.314462618153240 'http://physics.nist.gov/cgi-bin/cuu/Value?r
    ''' <summary>
    ''' The same gas constant in L·bar/(mol·K), i.e. R_JmolK divided by 100, since 1 L·bar equals
    ''' 100 J.
    ''' </summary>
    Public Const R As Double = 0.0831446261815324
    ''' <summary>
    ''' reference temperature in K
    ''' </summary>
    ''' <remarks>Most property calculations are relative to this state</remarks>
    Public Const Tref As Double = 298.15
    ''' <summary>
    ''' reference pressure in bar
    ''' </summary>
    Public Const Pref As Double = 1.0
    Public Const AirMW As Double = 28.9647

    ''' <summary>
    ''' temperature in K at standard conditions (for gas volumes)
    ''' </summary>
    Public Shared Tstd As Double = (60 - 32) * 5 / 9 + 273.15

    ''' <summary>
    ''' pressure in bar at gas volumes
    ''' </summary>
    Public Shared Pstd As Double = 1.01325

    Public Enum EquationsOfState
        PengRobinson
        SoaveRedlichKwong
    End Enum

    Public Shared Property ActiveFluid As Fluid = Nothing

    ''' <summary>
    ''' Only setIsDownholeMember changes this flag, and it is checked only when ModeSelection is
    ''' assigned a different mode.
    ''' </summary>
    Private Shared IsDownholeMember As Boolean = False
    Private Shared _mode As Modes = Modes.Limited
    Private Shared DHJIPOnlyMessage As String = "Full thermo model is only available to Northfield Research Consortium members only."

    Public Enum Modes
        Full
        Limited
        full_volatile
    End Enum

    Public Shared Sub setIsDownholeMember(isMember As Boolean, password As String)
        'If an invalid password is supplied, no action.
        If password = "<MEMBER_PASSWORD>" Then
            IsDownholeMember = isMember
        End If
    End Sub


    Public Shared Property ModeSelection As Modes
        Get
            Return _mode
        End Get
        Set(value As Modes)
            ' Assigning the current mode returns at once without a membership check; only an
            ' actual change needs the flag set.
            If (value <> _mode) Then
                If (IsDownholeMember) Then
                    _mode = value
                    updateModelWithMode()
                Else
                    Throw New AccessDeniedException(DHJIPOnlyMessage)
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns True when the current mode is one of those given and throws otherwise, so it never
    ''' returns False.
    ''' </summary>
    Friend Shared Function checkAccess(ParamArray modes As Modes()) As Boolean
        If modes.Contains(_mode) Then
            Return True
        Else
            Throw New AccessDeniedException(DHJIPOnlyMessage)
        End If
    End Function

    ''' <summary>
    ''' Full installs Peng-Robinson and Limited installs Soave-Redlich-Kwong. Both install Pitzer,
    ''' IAPWS-95 in molar form and WaterDielectric, and clear UsingMSE. A mode with no branch here
    ''' changes none of these properties.
    ''' </summary>
    Private Shared Sub updateModelWithMode()
        Select Case _mode
            Case Modes.Full
                EOS = PengRobinsonEOS.getInstance
                EOS_Options = New List(Of String)({ThermoNameList.PENG_ROBINSON_EOS})
                ActCoeffModel = New Pitzer
                ActCoeffModelOptions = New List(Of String)({ThermoNameList.PITZER_ACT_COEFF})
                WaterCalculator = New IAPWS_95("Molar")
                WaterDielectricCalculator = New WaterDielectric
                UsingMSE = False
            Case Modes.Limited
                EOS = SoaveRedlichKwongEOS.getInstance
                EOS_Options = New List(Of String)({ThermoNameList.SOAVE_REDLICH_KWONG_EOS})
                ActCoeffModel = New Pitzer
                ActCoeffModelOptions = New List(Of String)({ThermoNameList.PITZER_ACT_COEFF})
                WaterCalculator = New IAPWS_95("Molar")
                WaterDielectricCalculator = New WaterDielectric
                UsingMSE = False
        End Select
    End Sub


    ''' <summary>
    ''' An unrecognised name matches no case and keeps the current model, with no error raised.
    ''' </summary>
    Public Shared Sub setActCoeffModel(actCoeffModelName As String)
        Select Case actCoeffModelName
            Case ThermoNameList.PITZER_ACT_COEFF
                ActCoeffModel = Pitzer.getInstance
            Case ThermoNameList.MSE_MODEL
                ActCoeffModel = MixedSolventElectrolyte.getInstance
            Case ThermoNameList.IDEAL_ACT_COEFF
                ActCoeffModel = IdealActCoeff.getInstance
        End Select
    End Sub


    ''' <summary>
    ''' Several aliases map to one model. Peng-Robinson and SRK come from getInstance, but
    ''' Peng-Robinson-Peneloux is built anew on each call. Unknown names give Nothing, so callers
    ''' must check for it.
    ''' </summary>
    Public Shared Function getEOS(selection As String) As CubicEOS
        Select Case selection
            Case "PR", "Peng Robinson", "PengRobinson", ThermoNameList.PENG_ROBINSON_EOS
                Return PengRobinsonEOS.getInstance
            Case "VTPR", "Peng-Robinson-Peneloux", ThermoNameList.PENG_ROBINSON_PENELOUX
                Return New PengRobinsonPeneloux
            Case "SRK", ThermoNameList.SOAVE_REDLICH_KWONG_EOS
                Return SoaveRedlichKwongEOS.getInstance
            Case Else
                Return Nothing
        End Select
    End Function

    Public Shared Property ActiveEOS() As EquationsOfState = EquationsOfState.PengRobinson

    ''' <summary>
    ''' Builds a new instance from ActiveEOS on each call. It neither reads nor sets the EOS
    ''' property, so the two can point to different equations of state.
    ''' </summary>
    Public Shared Function getEOS() As AbstractEOS
        Select Case ActiveEOS
            Case EquationsOfState.PengRobinson
                Return New PengRobinsonEOS
            Case EquationsOfState.SoaveRedlichKwong
                Return New SoaveRedlichKwongEOS
            Case Else
                Throw New Exception("Unknown active EOS")
        End Select
    End Function

    ''' <summary>
    ''' Assigned by updateModelWithMode, which holds the EOS and activity model that the current
    ''' mode selects.
    ''' </summary>
    Public Shared Property EOS() As AbstractEOS
    Public Shared Property ActCoeffModel() As AbstractActCoeffModel
    Public Shared Property EOS_Options() As List(Of String)
    Public Shared Property ActCoeffModelOptions() As List(Of String)
    Public Shared Property WaterCalculator() As AbstractWaterModel = New KeenanWaterModel
    Public Shared Property WaterDielectricCalculator() As AbstractDielectricModel = New WaterDielectric
    Public Shared Property WaterViscosityCalculator() As AbstractWaterViscosityModel = New IAPWS_WaterViscosity
    Public Shared Property FlashCalculator() As Flash = New Flash
    Public Shared Property HKFCalculator() As HKF = New HKF
    Public Shared Property CaloricPropCalculator() As CaloricPropertyCalculator = New CaloricPropertyCalculator
    Public Shared Property OpenSystemSolver() As OpenSystemSolver = New OpenSystemSolver
    Public Shared Property ClosedSystemSolver() As ClosedSystemSolver = New ClosedSystemSolver

    ''' <summary>
    ''' The initial True lasts only until the shared constructor calls updateModelWithMode, which
    ''' clears it in both Full and Limited mode.
    ''' </summary>
    Friend Shared Property UsingMSE As Boolean = True

    ''' <summary>
    ''' Runs after every shared initializer above, so the models from the starting mode replace the
    ''' defaults assigned there.
    ''' </summary>
    Shared Sub New()
        updateModelWithMode()
    End Sub

End Class
