Namespace units
	''' <summary> 
	''' Computes unit conversion. Each unit type is associated with its base unit (e.g. length with meters). The UnitFactor class 
	''' computes the conversions to base. It multiplies by a coefficient and includes conversions that cannot be represented 
	''' by a linear relationship (e.g. temperature). 
	''' </summary>
	Public Class UnitFactor

		''' <summary>
		''' Parallel arrays: operators(i) goes with factors(i), and operators must be at least as
		''' long as factors.
		''' </summary>
		Private operators As String()
		Private factors As Double()

		Public Sub New()
			operators = New String(){"*"}
			factors = New Double(){1}
		End Sub


		''' <summary>
		''' Stores the caller's arrays without copying, so setFactor writes into them.
		''' </summary>
		Public Sub New(ByVal factors As Double(), ByVal operators As String())
			Me.operators = operators
			Me.factors = factors
		End Sub

        ''' <summary>
        ''' Applies the steps first to last. With isIntervalValue, "+" and "-" steps are skipped.
        ''' For a chain of "*" 1.8 then "+" 32, 100 becomes 212, but an interval of 100 becomes 180.
        ''' </summary>
        Public Function getNewvalueFrom(ByVal old As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
            Dim newValue As Double = old
            Dim i As Integer
            For i = 0 To factors.Length - 1
                If Not (isIntervalValue And (operators(i).Equals("+") Or operators(i).Equals("-"))) Then
                    newValue = getResult(newValue, operators(i), factors(i))
                End If
            Next i
            Return newValue
        End Function

        ''' <summary>
        ''' Walks the chain backwards with inverse steps, so for the same chain 212 returns to 100.
        ''' </summary>
        Public Function getNewvalueTo(ByVal old As Double, Optional ByVal isIntervalValue As Boolean = False) As Double
            Dim newValue As Double = old
            Dim i As Integer
            For i = factors.Length - 1 To 0 Step -1
                If Not (isIntervalValue And (operators(i).Equals("+") Or operators(i).Equals("-"))) Then
                    newValue = getResultReverse(newValue, operators(i), factors(i))
                End If
            Next i
            Return newValue
        End Function

		Private Function getResult(ByVal value As Double, ByVal operatorName As String, ByVal factor As Double) As Double
			Dim del As Double ' For basic calculation
			Select Case operatorName
				Case "*"
					del = value * factor

				Case "+"
					del = value + factor

				Case "/"
					' Divides the factor by the value, so a zero value yields Infinity. The step
					' is its own inverse, which is why the reverse uses the same formula.
					del = factor / value

				Case "-"
					del = value - factor

				' Unknown operators pass the value through unchanged.
				Case Else
					del = value
			End Select
			Return del
		End Function

   Private Function getResultReverse(ByVal value As Double, ByVal operatorName As String, ByVal factor As Double) As Double
     Dim del As Double ' For basic calculation
     Select Case operatorName
       Case "*"
        del = value / factor

       Case "+"
        del = value - factor

       Case "/"
        del = factor / value

       Case "-"
        del = value + factor

       Case Else
        del = value
     End Select
     Return del
   End Function

		Public Sub setFactor(ByVal i As Integer, ByVal newValue As Double)
			' Zero is refused except for a "+" or "-" step: a "*" step divides by its factor in the
			' reverse direction, and a "/" step would map every value to zero.
			' An index past the end is ignored silently.
			If i > factors.Length - 1 OrElse (newValue = 0 AndAlso Not (operators(i).Equals("+") OrElse operators(i).Equals("-"))) Then
				Return
			End If

			factors(i) = newValue
		End Sub
	End Class
End Namespace
