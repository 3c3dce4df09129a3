Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units

Namespace helper
''' <summary>
''' Stores values as Double in the parameter's base unit and shows them in the current unit.
''' </summary>
Public Class ParameterDataColumn : Inherits AbstractParameterDataColumn

#Region "MethodsOverriden"
    Public Sub New(param As Parameter)
        MyBase.New(param)
        Me.DataType = System.Type.GetType("System.Double")
    End Sub


    ''' <summary>
    ''' Header for CSV will contain the name of parameter and its relative base unit (unit independent of
    ''' current unit system). Base unit of parameter should be passed as currentunit when loading the table.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function getDisplayHeaderText() As String
        ' The grid header shows the current unit, while the CSV header shows the base unit.
        Dim parameter As Parameter = DirectCast(Me.Parameter, Parameter)
        Dim prefix As String = MyBase.getDisplayHeaderText()
        Dim postfix As String = ""
        If Not parameter.getCurrentUnit() Is Unit.NULL Then postfix = String.Format(" ({0})", parameter.getCurrentUnitName)
        Return prefix & postfix
    End Function

    ''' <summary>
    ''' Returns parameter value converted to current unit in string
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function getProperDisplayValue(val As Object) As String
        If IsDBNull(val) Then
            Return ""
        Else
            Dim param As Parameter = DirectCast(Me.Parameter, Parameter)
            Dim basae As Unit = param.getCurrentUnit
            ' The stored value is in the base unit and is converted to the current unit for
            ' display.
            Dim tmp As String = param.getViewValue(CDbl(val), basae, False, Nothing)
            Return tmp
        End If
    End Function

    ''' <summary>
    ''' Value received from gui or can be received from store. Store is always in base unit value
    ''' with actual datatype double.
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function parseValue(val As Object) As Object
        Dim dbl As Double
        ' Input that does not parse is stored as an empty cell.
        Dim parsed As Boolean = Double.TryParse(val, dbl)
        If Not parsed Then Return DBNull.Value
        Dim param As Parameter = DirectCast(Me.Parameter, Parameter)
        ''This method also contains implicit type conversion. All cases might be covered not sure though
        Dim converted As Double = param.getParameterBaseUnit().convertFrom(dbl, param.getCurrentUnit(), False)
        Return converted
    End Function
#End Region

End Class

End Namespace
