Imports edu.obrelia.zalbemex.modeling.param

Namespace helper
''' <summary>
''' Factory used to instantiate a parameter DataColumn given a parameter
''' </summary>
''' <remarks></remarks>
Public Class ParamDataColumnFactory

    ''' <summary>
    ''' Returns a parameterdatacolumn with the same datatype as the parameter.
    ''' </summary>
    ''' <param name="param"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
	Public Shared Function createColumn(param As AbstractParameter) As AbstractParameterDataColumn
		' The column's DataType follows the parameter kind: Double, String or Int32. Any other
		' AbstractParameter kind throws NotImplementedException.
		If TypeOf param Is Parameter Then
			Return New ParameterDataColumn(DirectCast(param, Parameter))
		ElseIf TypeOf param Is StringParameter Then
			Return New StringParamDataColumn(DirectCast(param, StringParameter))
        ElseIf TypeOf param Is OptionParameter Then
            Return New OptionParamDataColumn(DirectCast(param, OptionParameter))
        Else
			Throw New System.NotImplementedException
		End If
    End Function

End Class
End Namespace
