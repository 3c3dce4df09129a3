' Holds one Pitzer interaction parameter for a set of chemicals, either as a fixed number or as a
' function of temperature and pressure. The constructors fill one of these two forms. calcValue
' picks the form at evaluation time: a stored Value that is not NaN wins, otherwise CalcFunc is
' called, otherwise the result is zero.
Namespace electrolyte

    Public Class PitzerParam

        Enum PitzerParamType
            Beta0
            Beta1
            Beta2
            Cphi
            Theta
            Lambda
            Psi
            Zeta
            Beta0_dP
            Beta1_dP
            Beta2_dP
            C_v
            Beta0_dT
            Beta1_dT
            Beta2_dT
            Cphi_dT
        End Enum
        Public Property ParamType As PitzerParamType
        Public Property Chems As String()
        ''' <summary>
        ''' NaN marks "no constant given", and calcValue checks for exactly this to decide whether
        ''' to fall back to CalcFunc.
        ''' </summary>
        Public Property Value As Double = Double.NaN
        Public Property Source As String = "Not Provided"
        ''' <summary>
        ''' Called as CalcFunc(T, P), so the first argument is temperature and the second is
        ''' pressure.
        ''' </summary>
        Public Property CalcFunc As Func(Of Double, Double, Double) = Nothing


        Public Sub New(type As PitzerParamType, chems As String(), value As Double, Optional source As String = "Not Provided")
            Me.ParamType = type
            Me.Chems = chems
            Me.Value = value
            Me.Source = source
        End Sub

        ''' <summary>
        ''' Value is left at its NaN default here, so calcValue always takes the function path for
        ''' parameters built this way.
        ''' </summary>
        Public Sub New(chems As String(), Method As Func(Of Double, Double, Double), paramType As PitzerParamType, Optional source As String = "Not Provided")
            Me.Chems = chems
            Me.CalcFunc = Method
            Me.ParamType = paramType
            Me.Source = source
        End Sub

        Public Sub New(chems As String(), paramType As PitzerParamType, val As Double, Optional source As String = "Not Provide")
            Me.Chems = chems
            Me.Value = val
            Me.ParamType = paramType
            Me.Source = source
        End Sub

        Public Overrides Function toString() As String
            Dim chemsString As String = ""
            For Each chem In Chems
                chemsString &= chem & ","
            Next
            ' Drops the trailing comma, so {"Na+","Cl-"} prints as "Na+,Cl-". An empty Chems array
            ' leaves the string empty.
            If chemsString.Length > 0 Then chemsString = chemsString.Remove(chemsString.Length - 1, 1)
            ' Function-based parameters print their Value as NaN, because only the stored constant
            ' is shown.
            Return String.Format("{0} - {1}: {2}", chemsString, ParamType.ToString, Value.ToString("G4"))
        End Function

        Public Function calcValue(T As Double, P As Double) As Double
            If Double.IsNaN(Value) Then
                If CalcFunc IsNot Nothing Then Return CalcFunc.Invoke(T, P)
            Else
                Return Value
            End If

            ' Reached only when Value is NaN and no CalcFunc is set, so a parameter with neither
            ' form counts as zero.
            Return 0.0
        End Function

    End Class
End Namespace
