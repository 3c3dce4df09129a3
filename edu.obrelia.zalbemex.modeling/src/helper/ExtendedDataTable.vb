' A DataTable that reports its edits to an owning parent and can persist itself as CSV in the
' current case's temp folder. OnColumnChanged and OnRowChanged accept each change at once and call
' the parent's onExtendedDataTableChanged. holdUpdates suspends these callbacks and saving, and
' resumeUpdates saves once when it ends the hold. The constructor that takes a CSV name adds
' parameter columns first and then loads rows from that file. Writing goes through
' CSVWriter.Write, and reading expects the header and field layout that it produces.
Imports System.IO
Imports System.Collections.Generic
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.controller

Namespace helper
Public Class ExtendedDataTable : Inherits DataTable
    Implements INotifier, IUnitSystemListener

    ''' <summary>
    ''' Receives the change callbacks. While it is Nothing, edits are not reported.
    ''' </summary>
    Private _parent As IExtendedDataTableParent = Nothing
    ''' <summary>
    ''' File name relative to the case temp folder. An empty name means the table is never saved or
    ''' loaded.
    ''' </summary>
    Private _saveFileName As String = ""
    ''' <summary>
    ''' While False, change callbacks, notifications and save are all skipped.
    ''' </summary>
    Private _handleUpdates As Boolean = True

    Dim _listeners As List(Of IListener)

    Public Sub New()
        MyBase.New()
        ' Registers with the unit system, but onUnitSystemChange does nothing.
        UnitSystem.registerListener(Me)
    End Sub

    Public Sub New(tableName As String, parent As IExtendedDataTableParent)
        MyBase.New(tableName)
        _parent = parent
        UnitSystem.registerListener(Me)
    End Sub

    ''' <summary>
    ''' intended to use with base datatable not extended datatable
    ''' </summary>
    Public Sub New(tableName As String, parent As IExtendedDataTableParent, csvName As String, params As IEnumerable(Of AbstractParameter))
        ' Chaining sets the parent. The columns are added before loading, so CSV headers that
        ' match them reuse their types instead of guessed ones.
        Me.New(tableName, parent)
        _saveFileName = csvName
        For Each param As AbstractParameter In params
            ' The factory picks a column class by parameter type and throws for any other
            ' parameter type.
            Me.addColumn(param)
        Next
        Me.loadFromCSV()
    End Sub

    Public Sub setParent(parent As IExtendedDataTableParent)
        _parent = parent
    End Sub

    Public Sub addColumn(colParam As AbstractParameter)
        Columns.Add(ParamDataColumnFactory.createColumn(colParam))
    End Sub

    Public Sub addColumn(colName As String, dtype As Type)
        Columns.Add(New DataColumn(colName, dtype))
    End Sub

    ''' <summary>
    ''' The indices are not used; any cell change is reported as a change to the whole table.
    ''' </summary>
    Public Sub onCellValueChanged(rowIndex As Integer, columnIndex As Integer)
        If (Me._handleUpdates) Then
            If (Not Me._parent Is Nothing) Then
                Me._parent.onExtendedDataTableChanged(Me)
            End If
        End If
    End Sub

    Public Sub onValuesChanged()
        If (Me._handleUpdates) Then
            If (Not _parent Is Nothing) Then
                Me._parent.onExtendedDataTableChanged(Me)
            End If
        End If
    End Sub

#Region "SaveFileName"
    Public Property SaveFileName As String
        Get
            Return _saveFileName
        End Get
        Set(value As String)
            ' Renaming deletes the file under the old name, then saves under the new name if it is
            ' non-empty and contains ".csv". For example, "a.csv" to "b.csv" removes a.csv and
            ' writes b.csv. When there is no case, the old path is Nothing, File.Exists returns
            ' False, and nothing is deleted.
            If Me._saveFileName <> value Then
                Dim oldFile As String = getSaveFilePath()
                Me._saveFileName = value
                If File.Exists(oldFile) Then File.Delete(oldFile)
                'if filename changed ->  save table again to new filename
                If Me._saveFileName <> "" And Me._saveFileName.Contains(".csv") Then save()
            End If
        End Set
    End Property

    Private Function getCaseDir() As String
        ' The case comes from DataController; with no case, no path can be built.
        Dim case2 As AggregateModel = DataController.getCorrosionCase()
        If Not case2 Is Nothing Then
            Return case2.fileManager.mtempFolderPath
        Else
            Return Nothing
        End If
    End Function

    Private Function getSaveFilePath() As String
        Dim caseDir As String = getCaseDir()
        If caseDir Is Nothing Or Me._saveFileName = "" Then
            Return Nothing
        Else
            Return Path.Combine(caseDir, Me._saveFileName)
        End If
    End Function
#End Region

    ''' <summary>
    ''' Does nothing while updates are held or no path exists. Write errors are only traced.
    ''' </summary>
    Private Sub save()
        Try
            If Not Me._handleUpdates Then
                Exit Sub
            End If
            'save the table to case
            Dim saveTo As String = getSaveFilePath()
            If Not saveTo Is Nothing Then
                CSVWriter.Write(Me, saveTo)
            End If
        Catch ex As Exception
            Trace.WriteLine("Could not save table to case directory: " & ex.StackTrace)
        End Try
    End Sub

    Public Sub holdUpdates()
        Me._handleUpdates = False
    End Sub

    ''' <summary>
    ''' Acts only if updates were held, so a second call does nothing. When notifyParent is True, a
    ''' parent must already be set.
    ''' </summary>
    Public Sub resumeUpdates(Optional notifyParent As Boolean = False)
        If Not Me._handleUpdates Then
            Me._handleUpdates = True
            Me.save()
            If notifyParent Then
                Me._parent.onExtendedDataTableChanged(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Header text from " (" on is dropped, so "Temp (K)" matches column "Temp". A missing file or
    ''' any parse error ends the load; the error is only traced, and the rows read so far stay in
    ''' the table.
    ''' </summary>
    Private Sub loadFromCSV()
        Try
            Dim csvFile As String = getSaveFilePath()
            Dim data As String() = File.ReadAllLines(csvFile)

            Dim k As Integer = 0

            Dim firstRow As String = data(0)
            Dim headers As String() = firstRow.Split({","c}, StringSplitOptions.None)

            Dim columns As New List(Of DataColumn)

            Dim col As DataColumn
            For Each header In headers
                If header.Contains(" (") Then
                    header = header.Substring(0, header.IndexOf(" ("))
                ElseIf header = "" Then
                    Continue For
                End If
                If Not Me.Columns.Contains(header) Then
                    'add column to table and lookup list
                    Dim coltype As String = "System.String"
                    Dim doub As Double = Double.MinValue
                    Dim sampleValues As String() = data(1).Split(","c)
                    ' The column type is guessed from the first data line. For example, "1.5,abc,"
                    ' makes the first new column Double and the second String. k counts the
                    ' non-empty headers, so it indexes that line's fields.
                    If k < sampleValues.Length AndAlso Double.TryParse(sampleValues(k), doub) Then
                        coltype = "System.Double"
                    End If
                    col = New DataColumn(header, Type.GetType(coltype))
                    Me.Columns.Add(col)
                    columns.Add(col)
                Else
                    'add the already existing column to lookup
                    columns.Add(Me.Columns(header))
                End If
                'increase k
                k += 1
            Next

            ' Empty lines are skipped. Empty fields stay DBNull, and the writer's trailing empty
            ' field is skipped before it could index past the column list.
            For i = 1 To data.Count - 1
                If data(i) = "" Then
                    Continue For
                End If
                Dim row As DataRow = Me.NewRow()
                Dim rowData As String() = data(i).Split({","}, StringSplitOptions.None)
                For k = 0 To rowData.Count - 1
                    If rowData(k) = "" Then
                        Continue For
                    End If
                    col = columns(k)
                    Dim converter As System.ComponentModel.TypeConverter
                    converter = System.ComponentModel.TypeDescriptor.GetConverter(col.DataType)
                    ' The TypeConverter for the column's DataType turns the text into a Double,
                    ' String or other stored type.
                    row(col) = converter.ConvertFrom(rowData(k))
                Next
                ' With updates not held, adding the row triggers OnRowChanged, which accepts it
                ' and notifies the parent once for each loaded row.
                Me.Rows.Add(row)
            Next

            Me.AcceptChanges()

        Catch ex As Exception
            Trace.WriteLine("Could not load datatable from csv file.", TraceEventType.Error.ToString())
        End Try
    End Sub

#Region "Listeners"
    Public Sub registerListener(vl As IListener) Implements INotifier.registerListener
        If _listeners Is Nothing Then _listeners = New List(Of IListener)
        If Not _listeners.Contains(vl) Then _listeners.Add(vl)
    End Sub

    Public Sub removeListener(vl As IListener) Implements INotifier.removeListener
        If Not _listeners Is Nothing AndAlso _listeners.Contains(vl) Then
            _listeners.Remove(vl)
        End If
    End Sub

    Public Sub notifyListeners(msg As String) Implements INotifier.notifyListeners
        'nothing to notify here
    End Sub

    Public Sub clearListener() Implements INotifier.clearListener
        If Not _listeners Is Nothing Then
            _listeners.Clear()
        End If
    End Sub

    Private Sub notifyListenersValueChanged()
        'nothing to notify
    End Sub
#End Region

    Public Sub onUnitSystemChange() Implements IUnitSystemListener.onUnitSystemChange

    End Sub

    ''' <summary>
    ''' MyBase.OnColumnChanged is not called, so the ColumnChanged event of this table is not
    ''' raised. Subclasses and the parent get changes only through this override.
    ''' </summary>
    Protected Overrides Sub OnColumnChanged(e As DataColumnChangeEventArgs)
        If Me._handleUpdates Then
            ' Values set on a new row before Rows.Add arrive while the row is detached and are
            ' ignored here. The Added case in OnRowChanged reports them.
            If e.Row.RowState = DataRowState.Detached Then
                Exit Sub
            End If
            Dim temp As Double = 0D
            ' Accepting at once returns every row to Unchanged, so OnRowChanged sees the Added
            ' state only for a freshly added row.
            Me.AcceptChanges()
            If Me._parent IsNot Nothing Then Me._parent.onExtendedDataTableChanged(Me)
        End If
    End Sub

    Protected Overrides Sub OnRowChanged(e As DataRowChangeEventArgs)
        If Me._handleUpdates Then
            If (e.Row.RowState = DataRowState.Added) Then
                Dim tmp As Double = 0D
                Me.AcceptChanges()
                If Me._parent IsNot Nothing Then Me._parent.onExtendedDataTableChanged(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the columns and the rows, unlike DataTable.Clone, which copies columns only. The copy
    ''' has no parent and no save file name, so resumeUpdates saves nothing, and the copied rows
    ''' stay in the Added state. Any failure returns Nothing.
    ''' </summary>
    Public Function Clone() As ExtendedDataTable
        Try
            Dim dTable As New ExtendedDataTable
            For Each col As DataColumn In Me.Columns
                Dim dColumn As AbstractParameterDataColumn = TryCast(col, AbstractParameterDataColumn)
                If Not dColumn Is Nothing Then
                    Dim newColumn As AbstractParameterDataColumn = dColumn.Clone()
                    ' The column may be named apart from its parameter; the rows are copied by name.
                    newColumn.ColumnName = dColumn.ColumnName
                    dTable.Columns.Add(newColumn)
                Else
                    Dim newColumn As New DataColumn
                    With newColumn
                        .ColumnName = col.ColumnName
                        .DataType = col.DataType
                        .ReadOnly = col.ReadOnly
                    End With
                    dTable.Columns.Add(newColumn)
                End If
            Next
            ' Holding updates skips the per-row accept and parent notification while the rows are
            ' copied.
            dTable.holdUpdates()
            For Each row As DataRow In Me.Rows
                Dim newRow As DataRow = dTable.NewRow
                For Each col As DataColumn In Me.Columns
                    newRow(col.ColumnName) = row(col.ColumnName)
                Next
                dTable.Rows.Add(newRow)
            Next
            dTable.resumeUpdates()
            Return dTable
        Catch ex As Exception
            Trace.WriteLine("Could not clone table.", TraceEventType.Error.ToString)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
