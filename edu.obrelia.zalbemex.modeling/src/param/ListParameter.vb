' Holds a parameter whose value is a list of named items, each with its own enabled and selected
' flags. Items come from a comma-separated defaultValue in the parameter XML or from LoadRange.
' The input node's currentValue then sets which items are selected. The value is written out as a
' comma-joined list of the names of items that are both enabled and selected, and that string
' serves the case file, getValue, Excel and the saved currentValue. Clone gives each copy its own
' items.
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports Microsoft.Office.Interop.Excel

Namespace param
<System.Serializable()>
Public Class ListParameter
    Inherits AbstractParameter

    ''' <summary>
    ''' Items keep their insertion order, which sets the order of names in getStringValue and
    ''' ToArray.
    ''' </summary>
    Public Property Items As List(Of ListParameterItem)

    Public Sub New(user As AbstractModel, name As String)
        MyBase.New(user, name)
        Items = New Generic.List(Of ListParameterItem)
    End Sub

    Public Overrides Sub readParamAttributes(isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)
        ' Default items are read only when overwriting.
        If isOverwriting Then
            If mXMLNode.Attribute("defaultValue") IsNot Nothing Then
                If mXMLNode.Attribute("defaultValue").Value.Length > 0 Then
                    Dim defValuesString As String = mXMLNode.Attribute("defaultValue").Value
                    For Each val As String In defValuesString.Split(",")
                        ' Add's itemSelected defaults to True, so every default item starts
                        ' selected; a name that repeats updates the existing item instead of
                        ' adding a second one.
                        Add(val.Trim(), True)
                    Next
                End If
            End If
        End If
    End Sub

    Public Sub LoadRange(arr As String())
        ' Replaces all items, and each new item is enabled but unselected because
        ' ListParameterItem's selected flag defaults to False.
        Items.Clear()
        For Each val As String In arr
            Items.Add(New ListParameterItem(val, True))
        Next
    End Sub


    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        If mParamInputNode.Attribute("currentValue") IsNot Nothing Then
            Dim v As String = mParamInputNode.Attribute("currentValue").Value

            ' A blank or missing currentValue leaves the current selections unchanged.
            If Trim(v) <> "" Then
                ' Parts are not trimmed and names match exactly, so "a, b" selects "a" but not
                ' "b". Names with no matching item are ignored, and every item that is not named
                ' is deselected.
                Dim varray() As String = v.Split(",")
                For Each i As ListParameterItem In Items
                    If varray.Contains(i.Name) Then
                        i.Selected = True
                    Else
                        i.Selected = False
                    End If
                Next
            End If
        End If
    End Sub

    Public Function Contains(name As String) As Boolean
        For Each i As ListParameterItem In Items
            ' Contains ignores case, while Add, Remove, Selected and Enabled match names exactly.
            If i.Name.ToLower = name.ToLower Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        ' Writes the same string that readParamInputAttributes splits back into selections.
        paramAttributes.Add(New XAttribute("currentValue", getStringValue()))
    End Sub

    Public Overloads Sub Add(name As String, Optional itemEnabled As Boolean = True, Optional itemSelected As Boolean = True)
        If Items Is Nothing Then Items = New List(Of ListParameterItem)
        ' Matches the name exactly, so an existing item is updated rather than added again.
        Dim i As ListParameterItem = Items.Find(Function(x) x.Name = name)
        If i Is Nothing Then
            'add new item
            Items.Add(New ListParameterItem(name, itemEnabled, itemSelected))
        Else
            i.Enabled = itemEnabled
            i.Selected = itemSelected
        End If
    End Sub

    Public Sub Remove(name As String)
        If Items Is Nothing Then Return 'empty list
        ' Removes only the first item with exactly this name; an unknown name is ignored.
        Dim i As ListParameterItem = Items.Find(Function(x) x.Name = name)
        If i IsNot Nothing Then
            Items.Remove(i)
        End If
    End Sub

    Public Overloads Sub Selected(name As String, b As Boolean)
        Dim i As ListParameterItem = Items.Find(Function(x) x.Name = name)
        If i IsNot Nothing Then
            i.Selected = b
        End If
    End Sub

    Public Sub Enabled(name As String, b As Boolean)
        Dim i As ListParameterItem = Items.Find(Function(x) x.Name = name)
        If i IsNot Nothing Then
            i.Enabled = b
        End If
    End Sub

    ''' <summary>
    ''' Returns every name, whatever its flags, unlike getStringValue.
    ''' </summary>
    Public Function ToArray() As String()
        Dim l As New List(Of String)
        For Each i As ListParameterItem In Items
            l.Add(i.Name)
        Next
        Return l.ToArray()
    End Function

    ''' <summary>
    ''' Get the number of ListParameterItems that are Enabled and Selected
    ''' </summary>
    Public Function Count() As Integer
        ' Uses the same enabled-and-selected test as getCsvString, so the count equals the number
        ' of names in getStringValue.
        Dim c As Integer = 0
        For Each i As ListParameterItem In Items
            If i.Enabled And i.Selected Then
                c = c + 1
            End If
        Next
        Return c
    End Function

    Public Overrides Function getStringValue() As String
        Return getCsvString(Items)
    End Function

    Private Function getCsvString(list As List(Of ListParameterItem)) As String
        If list Is Nothing Then
            Return ""
        End If
        If list.Count = 0 Then
            Return ""
        End If
        Dim s As String = ""
        For Each i As ListParameterItem In list
            ' Example: A (enabled, selected), B (enabled, not selected) and C (enabled, selected)
            ' build "A,C,".
            If i.Enabled And i.Selected Then
                s = s & i.Name & ","
            End If
        Next
        If s = "" Then
            Return s
        End If
        ' Drops the trailing comma, so "A,C," becomes "A,C".
        Return s.Remove(s.Length - 1)
    End Function

    Public Overrides Function toCaseFileString() As String
        Return getStringValue()
    End Function

    Public Overrides Function getValue() As Object
        Return getStringValue()
    End Function

    Public Overrides Sub writeInExcel(sheet As Worksheet, row As Integer, column As Integer)
        ' Puts the name in the given cell and the value string in the cell to its right.
        sheet.Cells(row, column) = mParamName
        sheet.Cells(row, column + 1) = getStringValue()
    End Sub

    Public Overrides Function Clone(user As AbstractModel) As AbstractParameter
        Dim newParam As New ListParameter(user, mParamName)
        newParam.mDisplayName = mDisplayName
        newParam.mVisible = mVisible
        newParam.mIsOutput = mIsOutput
        newParam.mHasResult = mHasResult
        newParam.mEnabled = mEnabled
        newParam.mIsParametric = mIsParametric
        newParam.sFlag = sFlag
        newParam.mHasUseInput = mHasUseInput
        newParam.mCloneSample = Me
        newParam.mShowInTable = mShowInTable
        ' The clone gets its own items: a model made from the same prototype (a batch row's case
        ' makes one) must not change this one's outputs.
        newParam.Items = Items.Select(Function(i) New ListParameterItem(i.Name, i.Enabled, i.Selected)).ToList()
        ' The input node is shared with the source parameter, not copied.
        newParam.mParamInputNode = mParamInputNode
        Return newParam
    End Function

End Class

''' <summary>
''' An item in a list parameter
''' </summary>
Public Class ListParameterItem
    Public Property Name As String
    Public Property Enabled As Boolean
    Public Property Selected As Boolean

    Public Overrides Function ToString() As String
        Return $"<ListParameterItem: Name = {Name}, Enabled = {Enabled}>"
    End Function

    ''' <summary>
    ''' Selected defaults to False here, while Add's itemSelected defaults to True.
    ''' </summary>
    Public Sub New(itemName As String, Optional itemEnabled As Boolean = True, Optional itemSelected As Boolean = False)
        Name = itemName
        Enabled = itemEnabled
        Selected = itemSelected
    End Sub

End Class
End Namespace
