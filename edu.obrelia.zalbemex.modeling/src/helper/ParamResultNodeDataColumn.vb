Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.Model
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.util.model


Namespace helper
''' <summary>
''' Data column that shows a parameter's values in its current unit and stores entered values in the
''' parameter's base unit.
''' </summary>
Public Class ParamResultNodeDataColumn
    Inherits AbstractParameterDataColumn

    Public Sub New(name As String, DisplayName As String, values As List(Of Double), UnitSystemName As String, BaseUnitName As String)

    End Sub

    Public Overrides Function getDisplayHeaderText() As String
        Dim p As Param.Parameter = CType(Parameter, Param.Parameter)

        Dim headerText = MyBase.getDisplayHeaderText()
        Dim unitText = ""
        ' Unitless parameters (Unit.NULL) keep the plain header; others get the current unit name
        ' in parentheses appended.
        If Not p.getCurrentUnit Is edu.obrelia.zalbemex.util.units.Unit.NULL Then
            unitText = String.Format(" ({0})", p.getCurrentUnitName)
        End If
        Return headerText & unitText
    End Function

    Public Overrides Function getProperDisplayValue(val As Object) As String
        ' Empty cells stay blank; any other value must convert to Double, and getViewValue renders
        ' it in the current unit.
        If IsDBNull(val) Then
            Return ""
        End If
        Dim p As Param.Parameter = CType(Parameter, Param.Parameter)
        Dim unit As edu.obrelia.zalbemex.util.units.Unit = p.getCurrentUnit

        Return p.getViewValue(CDbl(val), unit)  ' get the value in the current unit

    End Function

    ''' <summary>
    ''' transforms input value into appropriate base unit
    ''' </summary>
    Public Overrides Function parseValue(val As Object) As Object
        Dim value As Double
        ' Text that isn't a number becomes DBNull, an empty cell; numbers typed in the current
        ' unit are converted to the base unit, the reverse of getProperDisplayValue.
        If Not Double.TryParse(val, value) Then
            Return DBNull.Value
        End If
        Dim param As Param.Parameter = CType(Parameter, Param.Parameter)
        Dim baseUnit = param.getParameterBaseUnit()
        Return baseUnit.convertFrom(value, param.getCurrentUnit)
    End Function
End Class
End Namespace
