' Runs one single-point corrosion simulation for each row of a loaded table, writing each row's
' cells into a cloned case through column-to-parameter maps. Data arrives from a connection,
' either synchronously or on a BackgroundWorker. It passes through validateDataAfterLoad, which
' adds the "Selected" and "#" columns, and then replaces _legacyData, which also resets every map.
' Four check boxes (Chemistry, Flow, Condensation, Corrosion) decide which output options are
' enabled and which stages run for each row. prepareSimulation has to come first in a run, because
' it copies the filtered rows into _data, resets messageStore and hooks the trace listener that
' scheduleNextSimulation, mapRow and saveCurrentSimuResult rely on; per row,
' scheduleNextSimulation fills the clone and runs the stages, and saveCurrentSimuResult files the
' row's messages under its index and writes one separator-joined line.
Imports System.ComponentModel
Imports System.Configuration
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.tracer.TraceMessage
Imports edu.obrelia.zalbemex.util.units

Namespace multiplex
''' <summary>
''' The varying-parameter list of this model holds DataColumnMapParameter entries, each pairing a
''' case parameter with a column name and a column unit. An entry counts as mapped when its first
''' value, the column name, is non-empty, and addVaryingParameter keeps at most one entry per
''' parameter name.
''' </summary>
Public Class BatchModel
    Inherits ParametricModel
    ''' <summary>
    ''' _legacyData is the table returned by getDataSet, with its typed columns plus "Selected" and
    ''' "#". _data is rebuilt by prepareSimulation from the rows that pass the filter, with every
    ''' column added by name only, so its cells are held as strings and mapRow parses them.
    ''' </summary>
    Private _legacyData As DataSet, _data As New DataSet ' _legacyData is the original dataset while _data is the processed data
    ''' <summary>
    ''' Holds the warnings, errors and critical messages traced while the current row is processed.
    ''' onMessageReceived appends to it, saveCurrentSimuResult moves it into messageStore and starts
    ''' a fresh list, and scheduleNextSimulation checks it for errors before allowing the corrosion
    ''' stage.
    ''' </summary>
    Private messageList As List(Of TraceMessage)
    'The path of folder in which the cases will be saved
    Public Property CaseFilePath As String
        Get
            Return _caseFilePath
        End Get
        Set(value As String)
            _caseFilePath = value
        End Set
    End Property

    ''' <summary>
    ''' mCurrentRecord holds the "#" text of the row being processed. It labels hard-limit warnings
    ''' in mapRow, is passed to listeners, and becomes the output record when no Record cell was
    ''' taken.
    ''' </summary>
    Private _caseFilePath As String = "", mCurrentRecord As String = "0"
    ''' <summary>
    ''' Fetched from the case and cleared in prepareSimulation; when "Point Run" is an enabled and
    ''' selected output, saveCurrentSimuResult adds one point result to it for each row.
    ''' </summary>
    Dim batchResult As postprocessing.BatchModelResult
    'Store all the tracemessage produce while run of each row  '
    Dim messageStore As Dictionary(Of Integer, TraceMessage())
    ''' <summary>
    ''' Both constructors set the model names and load the connection types, which
    ''' listenToPrerequisiteModels later reads through getAllConnectionTypes to fill the Connection
    ''' Type options.
    ''' </summary>
    Public Sub New()
        mModelName = NameList.MODEL_NAME_BATCH_MODEL
        mDisplayName = NameList.DISPLAY_NAME_BATCH_MODEL
        edu.obrelia.zalbemex.modeling.controller.DataController.LoadConnectionTypes()
    End Sub
    Public Sub New(ByRef cc As AbstractCase)
        MyBase.New(cc)
        mModelName = NameList.MODEL_NAME_BATCH_MODEL
        mDisplayName = NameList.DISPLAY_NAME_BATCH_MODEL
        edu.obrelia.zalbemex.modeling.controller.DataController.LoadConnectionTypes()
    End Sub

    ''' <summary>
    ''' The clone is a fresh BatchModel, and only its case is set here: from parent when one is
    ''' given, otherwise from this model's own case.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim clone As New BatchModel
        If parent Is Nothing Then
            clone.setCorrosionCase(getCorrosionCase)
        Else
            clone.setCorrosionCase(parent)
        End If
        Return clone
    End Function
    ''' <summary>
    ''' This method is to notify all the tables that legacy data (_legacyData) is loaded/available.
    ''' In case _legacyData is modified, thus, it is required to update the widget that displays it, we aim to trigger synchronization
    ''' by calling this method again with parameter true.
    ''' </summary>
    ''' <param name="refresh"></param>
    ''' <remarks></remarks>
    Private Sub onSettingLegacyData(ByVal refresh As Boolean)
        ' With no listeners registered there is nothing to notify; otherwise only
        ' DataSourceListener instances receive onDataChange, and other listener kinds are skipped.
        If mModelListener Is Nothing Then Return
        For Each lst As IListener In mModelListener
            If TypeOf (lst) Is DataSourceListener Then CType(lst, DataSourceListener).onDataChange(refresh)
        Next
    End Sub
    ''' <summary>
    ''' Legacy data is to be returned as it is provided by the user. _data (processed data) will be returned by getLegacyDataSet() method
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function getDataSet() As System.Data.DataSet
        ' The table returned is _legacyData itself, with its "Selected" and "#" columns and every
        ' row regardless of the filter; the Record branch of onParamValueChanged rewrites "#"
        ' through this method.
        Return _legacyData
    End Function

    ''' <summary>
    ''' Each watched parameter gets clearListener before registerListener(Me), so
    ''' onParamValueChanged hears changes to the connection string, the filter expression and the
    ''' four stage check boxes.
    ''' </summary>
    Public Overrides Sub listenToPrerequisiteModels()
        MyBase.listenToPrerequisiteModels()
        getParameter(NameList.CONENCTION_STRING).clearListener()
        getParameter(NameList.CONENCTION_STRING).registerListener(Me)
        getParameter(NameList.FILTER_EXPRESSION).clearListener()
        getParameter(NameList.FILTER_EXPRESSION).registerListener(Me)

        getParameter("Chemistry").clearListener()
        getParameter("Chemistry").registerListener(Me)
        getParameter("Flow").clearListener()
        getParameter("Flow").registerListener(Me)
        getParameter("Condensation").clearListener()
        getParameter("Condensation").registerListener(Me)
        getParameter("Corrosion").clearListener()
        getParameter("Corrosion").registerListener(Me)

        ' The connection type options are read afresh from DataController on every call.
        Dim connTypes As String() = edu.obrelia.zalbemex.modeling.controller.DataController.getAllConnectionTypes
        CType(getParameter(NameList.CONENCTION_TYPE), OptionParameter).setOptions(connTypes)
        ' A model with no table yet gets the two-row default table, already numbered and marked
        ' selected by validateDataAfterLoad; an existing table is kept.
        If _legacyData Is Nothing Then _legacyData = validateDataAfterLoad(populateDefaultLegacyData())
        ' The Condensation box is enabled only when the case's corrosion type value is 3 or 4.
        ' While disabled, onParamValueChanged does not force it on and scheduleNextSimulation does
        ' not run it.
        Select Case getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getIntegerValue()
            Case 3, 4 : getParameter("Condensation").IsEnabled = True
            Case Else : getParameter("Condensation").IsEnabled = False
        End Select
        makeOutputOptionList()
    End Sub

    ''' <summary>
    ''' Builds a temperature and pressure table with the rows (60, 10) and (80, 20).
    ''' collectDoubleParameters runs first, so mVaryingParams exists and the blank maps are in
    ''' place; the two maps added afterwards then overwrite any blank entry of the same name through
    ''' addVaryingParameter.
    ''' </summary>
    Private Function populateDefaultLegacyData() As DataSet
        ' _legacyData is assigned here as well as returned, and the caller assigns the validated
        ' result back to it.
        _legacyData = New DataSet
        _legacyData.Tables.Add(New DataTable)

        _legacyData.Tables(0).Columns.Add("temperature", GetType(Double))
        _legacyData.Tables(0).Columns.Add("pressure", GetType(Double))

        _legacyData.Tables(0).Rows.Add(60, 10)
        _legacyData.Tables(0).Rows.Add(80, 20)
        collectDoubleParameters()

        Dim dataPoonMapTemp As New DataColumnMapParameter(Me, getCorrosionCase.getParameter(NameList.TEMPERATURE))
        ' The value array holds, in order, the column name, the unit name, an empty string and
        ' False; the first entry of each unit list supplies the column unit.
        dataPoonMapTemp.setValue(New Object() {"temperature", Unit.temperature_units(0).getName(), "", False}, True, True, False)
        addVaryingParameter(dataPoonMapTemp)

        Dim dataPoonMapPress As New DataColumnMapParameter(Me, getCorrosionCase.getParameter(NameList.TOTAL_PRESSURE))
        dataPoonMapPress.setValue(New Object() {"pressure", Unit.pressure_units(0).getName(), "", False}, True, True, False)
        addVaryingParameter(dataPoonMapPress)
        Return _legacyData
    End Function

    ''' <summary>
    ''' Order matters here. The base reads the stored parameters first. The data is then loaded
    ''' synchronously so the table exists before filterData marks rows. The maps are restored last,
    ''' because loading ends in setDataSet, which resets every map.
    ''' </summary>
    Public Overrides Sub readSubModels(ByVal inputDoc As System.Xml.Linq.XDocument)
        MyBase.readSubModels(inputDoc)
        ' The check boxes are read now: the output list follows them.
        makeOutputOptionList()
        'load data entered in excel sheet.
        If getParameter(NameList.CONNECTION_STRING).getStringValue.Length > 0 Then
            ' Passing False makes loadLegacyData call onDataLoaded before it returns, instead of
            ' on a background worker.
            loadLegacyData(getParameter(NameList.CONNECTION_STRING).getStringValue, False)
            filterData(getParameter(NameList.FILTER_EXPRESSION).getStringValue)
        End If

        ' Only elements whose className is DataColumnMapParameter are read back.
        ' getChildrenElement stores only maps that have a column, so unmapped entries are not
        ' restored and stay reset.
        Dim paramNodes = CType(mInputParamGroupsHashTable.Values(0), XElement).Elements
        For Each pNode As XElement In paramNodes
            If (pNode.Attribute("className").Value = GetType(DataColumnMapParameter).FullName) Then
                ' A map with the stored name is reused; otherwise a new one is built around the
                ' case parameter of that name and added.
                Dim mp As VaryingParameter = (From c As VaryingParameter In getVaryingParameters Where c.ParamName = pNode.Attribute("name").Value).FirstOrDefault
                If mp Is Nothing Then
                    mp = New DataColumnMapParameter(Me, getCorrosionCase.getParameter(pNode.Attribute("name").Value))
                    addVaryingParameter(mp)
                End If
                ' The stored value is split into the same field order as the arrays passed to
                ' setValue elsewhere.
                mp.setValue(DataColumnMapParameter.splitStoredValue(pNode.Attribute("currentValue").Value), True, True, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The base result is discarded: the only child written is a "Data Column Maps" group holding
    ''' each map whose column name is non-empty, which readSubModels reads back.
    ''' </summary>
    Public Overrides Function getChildrenElement() As XElement()
        MyBase.getChildrenElement()
        Dim groupDataColumnMap As XElement = New ParamGroup("Data Column Maps").createXElement()
        For Each dataMap As DataColumnMapParameter In getVaryingParameters()
            If dataMap.getValue()(0).ToString.Length > 0 Then groupDataColumnMap.Add(dataMap.createXElement())
        Next
        Return {groupDataColumnMap}
    End Function
    ''' <summary>
    ''' A connection string change loads data asynchronously, and a filter change only re-marks the
    ''' Selected column. The check-box rules below run on every parameter change, whichever
    ''' parameter it was.
    ''' </summary>
    Public Overrides Sub onParamValueChanged(ByRef param As AbstractParameter)
        MyBase.onParamValueChanged(param)
        If param.ParamName = NameList.CONENCTION_STRING Then
            loadLegacyData(param.getStringValue)
        ElseIf param.ParamName = NameList.FILTER_EXPRESSION Then
            filterData(getParameter(NameList.FILTER_EXPRESSION).getStringValue)
        End If


        ' Corrosion checked enables its outputs and forces Chemistry, Flow and, when enabled,
        ' Condensation to checked. Corrosion unchecked only disables the corrosion outputs and
        ' leaves the other boxes as they are.
        If getParameter("Corrosion").getStringValue = "Checked" Then
            addPointOutputOptions(True)
            CType(getParameter("Chemistry"), CheckBoxParameter).setValue(1)
            CType(getParameter("Flow"), CheckBoxParameter).setValue(1)
            If CType(getParameter("Condensation"), CheckBoxParameter).IsEnabled Then
                CType(getParameter("Condensation"), CheckBoxParameter).setValue(1)
            End If

        Else
            addPointOutputOptions(False)
        End If


        ' Condensation checked and enabled likewise forces Chemistry and Flow on.
        If CType(getParameter("Condensation"), CheckBoxParameter).IsEnabled Then
            If CType(getParameter("Condensation"), CheckBoxParameter).getValue = 1 Then
                CType(getParameter("Chemistry"), CheckBoxParameter).setValue(1)
                CType(getParameter("Flow"), CheckBoxParameter).setValue(1)
            End If
        End If
        ' String.Contains tests for a substring of the comma list, so any name that appears inside
        ' that text, whole or as a fragment such as "Chem", rebuilds the list.
        If "Chemistry,Flow,Condensation,Corrosion".Contains(param.ParamName) Then makeOutputOptionList()

        If TypeOf (param) Is DataColumnMapParameter Then
            Dim dpMap As DataColumnMapParameter = CType(param, DataColumnMapParameter)
            ' Mapping the Record entry to a column renumbers the shown rows, keeping only the text
            ' after the last dash. For example, a row whose "#" is "30-4" and whose new column
            ' holds "12" becomes "12-4".
            If dpMap.ParamName = "Record" Then
                For Each row As DataRow In getDataSet.Tables(0).Rows
                    ' The record is that column's value before the row number, e.g. "30-1"; a new map replaces an old prefix.
                    row("#") = row(dpMap.ColumnName).ToString & "-" & row("#").ToString.Split("-"c).Last()
                Next
                onSettingLegacyData(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks each row of _legacyData with whether DataTable.Select returns it for the expression;
    ''' an empty expression selects every row, and an invalid one is traced and leaves all marks
    ''' unchanged. prepareSimulation applies the filter again on its own and does not read the
    ''' Selected column.
    ''' </summary>
    Private Sub filterData(ByVal filterExpression As String)
        Dim filteredRows As DataRow() = Nothing
        Try
            filteredRows = _legacyData.Tables(0).Select(filterExpression)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("Filter cannnot be applied! " & ex.Message, TraceEventType.Error.ToString)
            Return
        End Try

        If filteredRows IsNot Nothing Then
            For Each r As DataRow In _legacyData.Tables(0).Rows
                If filteredRows.Contains(r) Then r("Selected") = True Else r("Selected") = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gathers the parameters of the case and of its chemistry, flow, optional condensation and
    ''' corrosion models, and makes sure each enabled, visible, non-output one has a map. Entries
    ''' that already have a column are left untouched, while unmapped ones receive a blank map's
    ''' value through addVaryingParameter.
    ''' </summary>
    Public Overrides Sub collectDoubleParameters()
        If mVaryingParams Is Nothing Then
            mVaryingParams = New List(Of VaryingParameter)
        End If

        Dim totalParams As ArrayList = getCorrosionCase.getAllParameters
        totalParams.AddRange(getCorrosionCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getAllParameters)
        totalParams.AddRange(getCorrosionCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getAllParameters)
        If getCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing Then totalParams.AddRange(getCorrosionCase.getModel(NameList.MODEL_TYPE_CONDENSATION).getAllParameters)
        totalParams.AddRange(getCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getAllParameters)

        For Each p As AbstractParameter In totalParams
            If p.IsEnabled And p.IsVisible And Not p.IsOutput Then
                Dim q = getVaryingParameters.Find(Function(x) x.ParamName = p.ParamName)
                ' q is only a probe: when no entry exists, a throwaway map is built just to read
                ' its column name, and a second new map is the one that gets added.
                If q Is Nothing Then q = New DataColumnMapParameter(Me, p)
                If q.getValue(0).ToString.Length = 0 Then addVaryingParameter(New DataColumnMapParameter(Me, p))
            End If
        Next

        ' The query result is never Nothing, so the Record entry is added exactly when no entry of
        ' that name exists yet.
        Dim records = (From vp As VaryingParameter In mVaryingParams Where vp.ParamName = "Record")
        If records IsNot Nothing Then
            If records.Count = 0 Then
                addRcordMappingParameter()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Record entry wraps a StringParameter named Record owned by this model. This model
    ''' listens to the map, so choosing its column reaches the Record branch of onParamValueChanged.
    ''' </summary>
    Private Sub addRcordMappingParameter()
        Dim recordParam = New StringParameter(Me, "Record")
        Dim record = New DataColumnMapParameter(Me, recordParam)
        record.registerListener(Me)
        addVaryingParameter(record)
    End Sub
    ''' <summary>
    ''' A state change that leaves CurrentState at 1 re-collects the parameters, which picks up any
    ''' that became enabled or visible since the last collection.
    ''' </summary>
    Public Overrides Sub onModelStateChanged(ByVal sender As AbstractModel)
        MyBase.onModelStateChanged(sender)
        If CurrentState = 1 Then collectDoubleParameters()
    End Sub

    ''' <summary>
    ''' Every map is reset whenever the table is replaced, so none keeps a column name from the
    ''' previous table. Callers that want maps, such as onDataLoaded and readSubModels, set them
    ''' after this call.
    ''' </summary>
    Public Overrides Sub setDataSet(ds As DataSet)
        _legacyData = ds
        clearMapping()
    End Sub

    ''' <summary>
    ''' This thread to load the data using DataController
    ''' </summary>
    ''' <param name="connectionString">MCONN stream used to establish data connection</param>
    ''' <remarks>Date datatype for a value in a datacolumn field has some problems while reading into _legacyData. 
    ''' To handle it we have used _data. _data is a dataset without date type conflict, We read data 
    ''' into the dataset after choosing only rows contained in the _data. If a selector is used to select rows from the data,
    ''' datarows still point to rows in the _legacyData, as it does not have above datatype issues. 
    ''' </remarks>
    Private Sub loadLegacyData(ByVal connectionString As String,
                               Optional ByVal asynchronous As Boolean = True)
        ' The connection object is chosen by the current Connection Type value and is configured
        ' from the connection string before loading.
        Dim conn = edu.obrelia.zalbemex.modeling.controller.DataController.getConnection(getParameter("Connection Type").getStringValue())
        conn.parseConnectionString(connectionString)
        'Sync
        If Not asynchronous Then
            ' The synchronous path wraps the result, or the exception, in
            ' RunWorkerCompletedEventArgs, so both paths end in the same onDataLoaded.
            Try
                onDataLoaded(Nothing, New System.ComponentModel.RunWorkerCompletedEventArgs(conn.loadData(), Nothing, False))
            Catch ex As Exception
                onDataLoaded(Nothing, New System.ComponentModel.RunWorkerCompletedEventArgs(Nothing, ex, False))
            End Try
            Exit Sub
        End If

        ' The asynchronous path runs doLoadData on a worker thread. RunWorkerCompleted, and with
        ' it onDataLoaded, is raised through the synchronization context captured when
        ' RunWorkerAsync was called, which is the UI thread when the call comes from one.
        Dim bgWorker As New ComponentModel.BackgroundWorker
        AddHandler bgWorker.DoWork, AddressOf doLoadData
        AddHandler bgWorker.RunWorkerCompleted, AddressOf onDataLoaded
        notifySimuStatusListenerToShow("Data is being loaded...")
        bgWorker.RunWorkerAsync(conn)
    End Sub

    ''' <summary>
    ''' An exception thrown by loadData is caught by the BackgroundWorker and reaches onDataLoaded
    ''' as e.Error.
    ''' </summary>
    Private Sub doLoadData(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim conn As edu.obrelia.zalbemex.modeling.helper.IConnect = e.Argument
        e.Result = conn.loadData()
    End Sub

    ''' <summary>
    ''' e.Error is checked before e.Result, because reading Result from a failed worker throws. On
    ''' failure, the previous table and maps stay as they are.
    ''' </summary>
    Private Sub onDataLoaded(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Error IsNot Nothing Then
            Trace.WriteLine("Data could not be loaded from source due to " & e.Error.Message, TraceEventType.Warning.ToString)
            Exit Sub
        End If
        ' After "No data is imported!" the previous data stays too.
        Dim data As DataSet = validateDataAfterLoad(e.Result)
        If data Is Nothing Then Exit Sub
        setDataSet(data)
        ' For the DIRECTORY-mcorp connection, each name in paramNames is both a case parameter
        ' name and a column name, and every enabled, visible one is mapped to its same-named
        ' column. Option parameters get no unit and numeric ones get their base unit, so mapRow
        ' does not convert them.
        If getParameter(NameList.CONNECTION_TYPE).getStringValue = "DIRECTORY-mcorp" Then
            Dim fconn As edu.obrelia.zalbemex.modeling.helper.MCFileConnection = edu.obrelia.zalbemex.modeling.controller.DataController.getConnection(getParameter("Connection Type").getStringValue())
            For Each pname In fconn.paramNames
                Dim p As AbstractParameter = getCorrosionCase.getParameter(pname)

                ' Names with no matching case parameter are skipped.
                If p Is Nothing Then Continue For
                If p.IsEnabled And p.IsVisible Then
                    ' An existing entry of the same name is updated in place; otherwise a new map
                    ' is built, set and added.
                    Dim _vp As VaryingParameter = (From c As VaryingParameter In getVaryingParameters Where c.ParamName = p.ParamName).FirstOrDefault
                    If _vp Is Nothing Then
                        _vp = New DataColumnMapParameter(Me, p)
                        If TypeOf _vp.getParameter Is OptionParameter Then
                            _vp.setValue(New Object() {pname, "", "", False}, True, True, False)
                        ElseIf TypeOf _vp.getParameter Is Parameter Then
                            _vp.setValue(New Object() {pname, CType(p, Parameter).getBaseUnitName(), "", False}, True, True, False)
                        End If
                        addVaryingParameter(_vp)
                    Else
                        If TypeOf _vp.getParameter Is OptionParameter Then
                            CType(_vp, DataColumnMapParameter).setValue(New Object() {pname, "", "", False}, True, True, False)
                        ElseIf TypeOf _vp.getParameter Is Parameter Then
                            CType(_vp, DataColumnMapParameter).setValue(New Object() {pname, CType(p, Parameter).getBaseUnitName(), "", False}, True, True, False)
                        End If

                    End If

                End If
            Next
        End If


        ' False marks a newly loaded table rather than a refresh of the table already shown.
        onSettingLegacyData(False)
        Trace.WriteLine("Total " + _legacyData.Tables(0).Rows.Count.ToString() + " rows of data Is loaded.", TraceEventType.Information.ToString)
        notifySimuStatusListenerToShow("")
    End Sub

    ''' <summary>
    ''' This method removes mapping between columns with varing parameters
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub clearMapping()
        ' Each varying entry is cast to DataColumnMapParameter and has its mapping reset.
        Dim paramList As List(Of VaryingParameter) = getVaryingParameters()
        For Each p As DataColumnMapParameter In paramList
            p.resetMapping()
        Next
    End Sub
    ''' <summary>
    ''' This mthod does not triggers any calculation as all the inputs are read from spreadsheets for each row thus all caluclation happen run by run.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub autoCalculate()

    End Sub
    Public Overrides Function isCorrosionPossible(Optional ByVal showError As Boolean = True) As Boolean

        Dim vp As VaryingParameter = getVaryingParameters.Find(Function(x) x.getValue(0).ToString.Length > 0)
        If vp IsNot Nothing Then Return True
        Return True
    End Function

    ''' <summary>
    ''' Overrides the default implmentation to added check if the same parameter is mapped to different column on UI then old mapping is cleared.
    ''' </summary>
    ''' <param name="P"></param>
    ''' <remarks></remarks>
    Public Overrides Sub addVaryingParameter(ByVal P As VaryingParameter)
        ' At most one entry per parameter name is kept through this method: a new map for an
        ' existing name has its values copied into the stored entry, and the new object itself is
        ' dropped. For example, temperature stored on column "T1" and a new map on "T2" traces
        ' that temperature is no longer mapped to T1, and the stored entry then points to T2; a
        ' blank or identical old column gives no warning. mVaryingParams must already exist, which
        ' collectDoubleParameters sees to.
        Dim pp As VaryingParameter = mVaryingParams.Find(Function(x) x.ParamName = P.ParamName)
        If pp IsNot Nothing Then
            If pp.getValue(0).ToString.Length > 0 AndAlso Not pp.getValue(0).Equals(P.getValue(0)) Then
                Trace.WriteLine(String.Format("{0} is no longer mapped to column {1}", P.ParamName, pp.getValue(0)), TraceEventType.Warning.ToString)
            End If
            pp.setValue(P.getValue(), True, True, False)
        Else
            mVaryingParams.Add(P)
        End If

    End Sub
    ''' <summary>
    ''' Validates the loaded data and adds the row number and selection columns.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function validateDataAfterLoad(ByVal dataSet As DataSet) As DataSet
        ' A missing data set, a missing table collection or an empty table collection returns
        ' Nothing, which onDataLoaded treats as nothing imported. A table with no rows is warned
        ' about but still returned.
        If dataSet Is Nothing Then
            Trace.WriteLine("No data is imported!", TraceEventType.Warning.ToString)
            Return Nothing
        ElseIf dataSet.Tables Is Nothing Then
            Trace.WriteLine("No data is imported!", TraceEventType.Warning.ToString)
            Return Nothing
        ElseIf dataSet.Tables.Count = 0 Then
            Trace.WriteLine("No data is imported!", TraceEventType.Warning.ToString)
            Return Nothing
        ElseIf dataSet.Tables(0).Rows.Count = 0 Then
            Trace.WriteLine("No record is selected!", TraceEventType.Warning.ToString)
        End If
        ' Both columns are inserted at ordinal 0, "#" first and "Selected" second. When both are
        ' added here, "Selected" ends at index 0 and "#" at index 1, which is what row(0) below
        ' relies on.
        If Not dataSet.Tables(0).Columns.Contains("#") Then
            Dim col As DataColumn = dataSet.Tables(0).Columns.Add("#", GetType(String))
            col.SetOrdinal(0)
        End If
        If Not dataSet.Tables(0).Columns.Contains("Selected") Then
            Dim col As DataColumn = dataSet.Tables(0).Columns.Add("Selected", Type.GetType("System.Boolean"))
            col.SetOrdinal(0)
        End If
        ' Every row is marked selected and numbered from 1; a three-row table, for example, gets
        ' "#" values 1, 2 and 3. Running this again on a table would renumber "#" and drop any
        ' Record prefix.
        Dim count As Integer = 0
        For Each row As DataRow In dataSet.Tables(0).Rows
            count += 1
            row("#") = count
            row(0) = True
        Next
        Return dataSet
    End Function

    ''' <summary>
    ''' This_model model has its own implementation of this method which updates the params which vary for each run of simulation
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub makeOutputOptionList()
        ' Each stage's check box, read as the text "Checked", decides whether that stage's output
        ' options are enabled. Options are added the first time they are seen and only toggled
        ' afterwards. When there is no output option list, nothing happens.
        Dim outputParam As ListParameter = getOutputOptions()
        If outputParam Is Nothing Then Exit Sub

        'Chemistry 
        If getParameter("Chemistry").getStringValue = "Checked" Then addChemistryOutputOptions(True) Else addChemistryOutputOptions(False)
        'Flow
        If getParameter("Flow").getStringValue = "Checked" Then addFlowOutputOptions(True) Else addFlowOutputOptions(False)
        'Condensation
        If getParameter("Condensation").getStringValue = "Checked" Then addCondensationOutputOptions(True) Else addCondensationOutputOptions(False)
        'corrosion
        If getParameter("Corrosion").getStringValue = "Checked" Then addPointOutputOptions(True) Else addPointOutputOptions(False)
    End Sub
    ''' <summary>
    ''' Adds the chemistry parameter in the output list , if the chemistry is checkbox is selected
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub addChemistryOutputOptions(ByVal isEnabled As Boolean)
        ' Only enabled, visible output parameters of the chemistry model are offered. An item
        ' already in the list keeps its place and has only its Enabled flag set.
        Dim chemoutputParam As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
        Dim params As ArrayList = getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_TYPE_CHEMISTRY_MODEL).getAllParameters()
        For Each p As AbstractParameter In params
            If p.IsEnabled And p.IsVisible And p.IsOutput Then
                If chemoutputParam.Contains(p.ParamName) Then
                    chemoutputParam.Enabled(p.ParamName, isEnabled)
                Else
                    chemoutputParam.Add(p.ParamName, isEnabled)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' flow
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub addFlowOutputOptions(ByVal isEnabled As Boolean)
        ' Applies the same rule as for chemistry to the flow model's outputs.
        Dim outputParam As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
        Dim params As ArrayList = getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_TYPE_FLOW_MODEL).getAllParameters()

        For Each p As AbstractParameter In params
            If p.IsEnabled And p.IsVisible And p.IsOutput Then
                If outputParam.Contains(p.ParamName) Then
                    outputParam.Enabled(p.ParamName, isEnabled)
                Else
                    outputParam.Add(p.ParamName, isEnabled)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' condensation
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub addCondensationOutputOptions(ByVal isEnabled As Boolean)
        Dim outputParam As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
        ' When the case has no condensation model, no option is added or toggled.
        If getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_TYPE_CONDENSATION) Is Nothing Then Exit Sub
        Dim params As ArrayList = getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_TYPE_CONDENSATION).getAllParameters()

        For Each p As AbstractParameter In params
            If p.IsEnabled And p.IsVisible And p.IsOutput Then
                If outputParam.Contains(p.ParamName) Then
                    outputParam.Enabled(p.ParamName, isEnabled)
                Else
                    outputParam.Add(p.ParamName, isEnabled)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' corrosion
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub addPointOutputOptions(ByVal isEnabled As Boolean)
        ' Corrosion contributes the corrosion rate and the "Point Run" item. Point Run gets no
        ' column in the output, but it makes saveCurrentSimuResult keep a point result for each
        ' row.
        Dim outputParam As ListParameter = CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
        If outputParam.Contains(NameList.CORROSION_RATE) Then
            outputParam.Enabled(NameList.CORROSION_RATE, isEnabled)
        Else
            outputParam.Add(NameList.CORROSION_RATE, isEnabled)
        End If
        If outputParam.Contains("Point Run") Then
            outputParam.Enabled("Point Run", isEnabled)
        Else
            outputParam.Add("Point Run", isEnabled)
        End If
    End Sub

    Public Overrides Function useSelectParamButton() As Boolean
        Return False
    End Function

    Public Overrides Function useOutputButton() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This function which receives the indication of status for each simulation done based on,
    ''' number of Error or Warning received during simulation
    ''' 0: no error or warning message printed.
    ''' 1: Only warning message printed 
    ''' 2: There is error message printed.
    ''' 3: When batch model Is openned but no simulation is run.
    ''' </summary>
    ''' <param name="row">-1 returns the status of the last simulation, otherwise the status of the given row.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getStatus(ByVal row As Integer) As CorrosionModel.SIMULATION_STATE_RECORD
        ' Before any prepareSimulation, messageStore is Nothing and every row reads as notStarted.
        ' Otherwise row must be an index already stored by saveCurrentSimuResult, or -1 for the
        ' final entry of the store. Errors outrank warnings: a row holding one warning and one
        ' critical message is errorExists, a row holding only warnings is warningExists, and an
        ' empty list is proper.
        If messageStore Is Nothing Then Return CorrosionModel.SIMULATION_STATE_RECORD.notStarted
        Dim msgList As TraceMessage()
        If row = -1 Then msgList = messageStore.Last.Value Else msgList = messageStore(row)
        If msgList Is Nothing Then Return CorrosionModel.SIMULATION_STATE_RECORD.notStarted
        If msgList.Count = 0 Then Return CorrosionModel.SIMULATION_STATE_RECORD.proper
        Dim firstErrorMsg = (From m As TraceMessage In msgList Where m.EventType = TraceEventType.Error Or m.EventType = TraceEventType.Critical).FirstOrDefault
        Dim firstWarningMsg = (From m As TraceMessage In msgList Where m.EventType = TraceEventType.Warning).FirstOrDefault
        If firstErrorMsg IsNot Nothing Then Return CorrosionModel.SIMULATION_STATE_RECORD.errorExists
        If firstWarningMsg IsNot Nothing Then Return CorrosionModel.SIMULATION_STATE_RECORD.warningExists
        Return CorrosionModel.SIMULATION_STATE_RECORD.proper
    End Function
    ''' <summary>
    ''' This_model method returns the list of Tracemessage stored  for the selected row while run.
    ''' </summary>
    ''' <param name="row">The row number for which message needs to be fetched.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getMessages(ByVal row As Integer) As TraceMessage()
        ' row has the same precondition as in getStatus. Since onMessageReceived stores only
        ' warnings, errors and critical messages, the filter returns the whole stored array as a
        ' new array.
        Dim messages As TraceMessage() = messageStore(row)
        Return (From mesg As TraceMessage In messages Where mesg.EventType = TraceEventType.Warning Or mesg.EventType = TraceEventType.Error Or mesg.EventType = TraceEventType.Critical).ToArray
    End Function
    ''' <summary>
    ''' This_model method creates a header in the _model model which gets printed before the actual output
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub createHeaderForOutputFile(ByVal fs As System.IO.StreamWriter)
        ' The header has the same column order as the lines from saveCurrentSimuResult, since both
        ' walk getOutputOptions.Items with the same enabled-and-selected test and skip Point Run.
        ' For example, with ";" as separator and one selected output named X, the third line reads
        ' "#Row;Record;Status;X". The first two lines give the culture name reported by
        ' DataController.
        Dim header As String = "#CultureInfo" & vbCrLf
        header &= edu.obrelia.zalbemex.modeling.controller.DataController.getCultureInfo.Name & vbCrLf
        header &= "#Each line of data contains following data:" & vbCrLf
        header &= "#Row" & CorrosionModel.listSeparator & "Record" & CorrosionModel.listSeparator & "Status" & CorrosionModel.listSeparator

        For Each ppp As ListParameterItem In getOutputOptions.Items
            If ppp.Name = "Point Run" Then
                Continue For
            Else
                If ppp.Enabled And ppp.Selected Then
                    header &= ppp.Name
                    header &= CorrosionModel.listSeparator
                End If
            End If
        Next

        ' The loop always leaves a trailing separator after Status at least, so removing it never
        ' empties the header.
        fs.WriteLine(header.Remove(header.Length - CorrosionModel.listSeparator.Length))
    End Sub

    Public Overrides Function isReadyForSimulation(Optional ByVal showMessage As Boolean = True) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This_model method prepares for the actual simulation based on the filter applied
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function prepareSimulation() As Boolean

        ' _data is emptied of rows and columns on every run and rebuilt with the same column
        ' names, in the same order, as _legacyData, so changes to the loaded table are picked up
        ' each time.
        If _data.Tables.Count > 0 Then
            _data.Tables(0).Clear()
        Else
            _data.Tables.Add("Data")
        End If

        If _data.Tables(0).Columns IsNot Nothing Then _data.Tables(0).Columns.Clear()

        For Each column As DataColumn In _legacyData.Tables(0).Columns
            _data.Tables(0).Columns.Add(column.ColumnName)
        Next
        ' A Nothing or empty filter takes every row. A filter that matches nothing ends
        ' preparation with an error and returns False, while an invalid filter is only warned
        ' about and every row is used. For example, on the default table "temperature > 70" keeps
        ' the single row (80, 20).
        Dim filter As String = getParameter(NameList.FILTER_EXPRESSION).getStringValue
        If filter IsNot Nothing Then
            If filter.Length > 0 Then
                Try
                    Dim selectedRows = _legacyData.Tables(0).Select(filter)
                    If selectedRows.Count = 0 Then
                        Trace.WriteLine("Filer expression failed to select any data.", TraceEventType.Error.ToString)
                        Return False
                    End If
                    For Each row As DataRow In selectedRows
                        ' ItemArray carries the values by position, which lines up because the
                        ' columns were added in the same order.
                        _data.Tables(0).Rows.Add(row.ItemArray)
                    Next
                Catch ex As Exception
                    Trace.WriteLine("Filter could not be applied. " & ex.Message, TraceEventType.Warning.ToString)
                    For Each row As DataRow In _legacyData.Tables(0).Rows
                        _data.Tables(0).Rows.Add(row.ItemArray)
                    Next
                End Try
            Else
                For Each row As DataRow In _legacyData.Tables(0).Rows
                    _data.Tables(0).Rows.Add(row.ItemArray)
                Next
            End If
        Else
            For Each row As DataRow In _legacyData.Tables(0).Rows
                _data.Tables(0).Rows.Add(row.ItemArray)
            Next
        End If

        ' The result model is cleared so that point results from an earlier run do not remain.
        batchResult = getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_TYPE_CORROSION_RESULT)
        If batchResult IsNot Nothing Then batchResult.clearPointResult()
        ' messageStore is new for every run, while messageList is created only once and is
        ' otherwise replaced per row by saveCurrentSimuResult.
        messageStore = New Dictionary(Of Integer, TraceMessage())
        If messageList Is Nothing Then messageList = New List(Of TraceMessage)
        ' The listener is registered, and onMessageReceived attached, only when none is present.
        ' simulationfinished removes it, so a run after simulationfinished registers and attaches
        ' it afresh.
        If edu.obrelia.zalbemex.modeling.controller.DataController.TraceManager.getTraceListener("BatchRunMessageListener") Is Nothing Then
            edu.obrelia.zalbemex.modeling.controller.DataController.TraceManager.addTraceListener("BatchRunMessageListener", New BatchRunMessageListener)
            AddHandler edu.obrelia.zalbemex.modeling.controller.DataController.TraceManager.getTraceListener("BatchRunMessageListener").OnMessageReceived, AddressOf onMessageReceived
        End If

        ' totalCombins is the number of copied rows, and combinIndex starts at 0. combinIndex
        ' serves as the zero-based row of _data and as the key in messageStore, and a run with no
        ' rows does not start.
        totalCombins = _data.Tables(0).Rows.Count
        getParameter(NameList.SIMU_COUNT_TOTAL).setValue(totalCombins) 'make sure the total simulation parameter value is in sync with actual total

        If totalCombins > 0 Then
            combinIndex = 0
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' This_model method returns the single point model based on which simulation is run while at the same time the mapping of columns to selected varying parameter is performed.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function scheduleNextSimulation() As PointModel
        ' Builds the point model for row combinIndex of _data. The mapped inputs are written into
        ' cloneCase and the case file is saved; then chemistry, the partial-pressure adjustment,
        ' flow and condensation run in that order. AllowSimulation is cleared when a checked stage
        ' is not ready, when Corrosion is unchecked, or when an error or critical message has been
        ' collected for the row.
        Dim pm As PointModel = Nothing
        Dim row As DataRow = _data.Tables(0).Rows(combinIndex)
        ' This is the row number assigned in validateDataAfterLoad, prefixed when Record is mapped.
        mCurrentRecord = row("#")

        ' An existing clone is reused as is, without its corrosion model. A parameter whose cell
        ' mapRow skips, such as an empty or non-numeric cell, therefore keeps the value left by an
        ' earlier row.
        If cloneCase Is Nothing Then
            cloneCase = CType(mCorrosionCase.Clone, AbstractCase)
            cloneCase.clearModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        End If

        ' A new point model is made for every row and bound to the shared clone, with the
        ' simulation duration copied from this model.
        pm = cloneCase.makeNewPointModel()
        pm.setCorrosionCase(cloneCase)
        pm.getParameter(NameList.SIMU_DURATION).setValue(getParameter(NameList.SIMU_DURATION).getDoubleValue)

        'Before we map all the parameters, we should first map the corrosion model type,  flow model type and other _model types with out this, is not possible to map some of the parameters.
        'Batch model basically maps only the unit operation level parameters, so we need to set methods parameters by first mapping method types
        Dim inputvarParams As New List(Of VaryingParameter)
        Dim corrosionTypeMap = (From m As VaryingParameter In getVaryingParameters Where m.getParameter.ParamName = NameList.CORROSION_TYPE).FirstOrDefault
        Dim ifCorTypeMapped As Boolean = corrosionTypeMap.getValue(0).ToString.Length > 0
        If ifCorTypeMapped Then
            mapRow(row, corrosionTypeMap)
            cloneCase.onCorrosionTypeChanged()
        End If

        Dim flowTypeMap = (From m As VaryingParameter In getVaryingParameters Where m.getParameter.ParamName = NameList.FLOW_TYPE).FirstOrDefault
        Dim ifFLowTypeMapped As Boolean = flowTypeMap IsNot Nothing AndAlso flowTypeMap.getValue(0).ToString.Length > 0
        If ifFLowTypeMapped Then
            mapRow(row, flowTypeMap)
            cloneCase.onFlowTypeChanged()
        End If

        'Map all the other option parameters
        getVaryingParameters.FindAll(Function(x As VaryingParameter) x.getValue(0).ToString.Length > 0).Where(Function(m As VaryingParameter) TypeOf m.getParameter Is OptionParameter).ToList.ForEach(Sub(m) inputvarParams.Add(m))
        'Map all the other parameters
        getVaryingParameters.FindAll(Function(x As VaryingParameter) x.getValue(0).ToString.Length > 0).Where(Function(m As VaryingParameter) TypeOf m.getParameter Is Parameter).ToList.ForEach(Sub(m) inputvarParams.Add(m))

        ' Option maps are applied before numeric ones, and the corrosion-type and flow-type maps
        ' are included again, so they are applied a second time. An exception from a single map is
        ' dropped so the remaining maps still apply; mapRow traces most failures itself.
        For Each vp As VaryingParameter In inputvarParams
            Try
                mapRow(row, vp)
            Catch ex As Exception
            End Try
        Next

        ' A column named exactly "Record" supplies the record text written to the output. Without
        ' one, saveCurrentSimuResult falls back to mCurrentRecord when record is empty.
        If _data.Tables(0).Columns.Contains("Record") Then record = row("Record").ToString

        cloneCase.identifyState()
        ' When a folder is set, each row's mapped case is written before any stage runs, named
        ' from the one-based row; the third row, for example, gives "record3.mccase". A directory
        ' separator is added when the path lacks one.
        If CaseFilePath.Length > 0 Then
            Dim fileName As String
            If Not CaseFilePath.EndsWith(IO.Path.DirectorySeparatorChar) Then
                fileName = CaseFilePath & IO.Path.DirectorySeparatorChar & "record" & (combinIndex + 1).ToString & ".mccase"
            Else
                fileName = CaseFilePath & "record" & (combinIndex + 1).ToString & ".mccase"
            End If
            Dim fs = New IO.StreamWriter(fileName)
            cloneCase.writeCaseFile(fs)
            fs.Flush()
            fs.Close()
        End If

        'Now execute chemistry
        If getParameter("Chemistry").getStringValue = "Checked" Then
            ' A checked stage whose model is not in a ready state after identifyState is not
            ' calculated, and the point model is then not allowed to run.
            cloneCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).identifyState()
            If cloneCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).CurrentState Then
                cloneCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
            Else
                pm.AllowSimulation = False
            End If
        End If
        ' Runs whether or not Chemistry is checked. For each collected error mentioning "partial"
        ' or "Partial", total pressure is set to the sum of the CompoCol1 group values plus one
        ' percent and chemistry is recalculated; partial values 2 and 3, for example, give 5.05.
        ' messageList is then cleared, which drops the row's earlier messages, including that
        ' error. ToList takes a copy first, so clearing the list inside the loop does not disturb
        ' the iteration.
        Call (From m As TraceMessage In messageList Where m.EventType = TraceEventType.Error).ToList.ForEach(
            Sub(m)
                If m.Message.Contains("partial") Or m.Message.Contains("Partial") Then
                    Dim totalPartialPressure As Double = 0
                    For Each c As AbstractParameter In cloneCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).getParamGroup("CompoCol1").getAllParameters()
                        totalPartialPressure += c.getDoubleValue
                    Next
                    cloneCase.getParameter(NameList.TOTAL_PRESSURE).setValue(totalPartialPressure + totalPartialPressure * 0.01)
                    cloneCase.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL).doCalculation()
                    messageList.Clear()
                    Trace.WriteLine("Total pressure is adjusted to " & totalPartialPressure.ToString & " bar to avoid being less than sum of partial pressures.",
                                      TraceEventType.Warning.ToString)
                End If
            End Sub)


        'Now execute flow
        If getParameter("Flow").getStringValue = "Checked" Then
            cloneCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).identifyState()
            If cloneCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).CurrentState Then
                cloneCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).doCalculation()
                If Not TryCast(cloneCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL), multicorp.basemodel.FlowModel).isWaterWetting Then
                    'Messages are not cleared because the chemistry messages may still be valid and may contain bad ph or sour condition warnings
                End If
            Else
                pm.AllowSimulation = False
            End If
        End If

        'Now execute conensation
        If getParameter("Condensation").getStringValue = "Checked" And getParameter("Condensation").IsEnabled Then
            ' Condensation runs only when its box is both checked and enabled.
            cloneCase.getModel(NameList.MODEL_TYPE_CONDENSATION).identifyState()
            If cloneCase.getModel(NameList.MODEL_TYPE_CONDENSATION).CurrentState Then
                cloneCase.getModel(NameList.MODEL_TYPE_CONDENSATION).doCalculation()
            Else
                pm.AllowSimulation = False
            End If
        End If


        'Now only execute corrosion model if corrosion type is selected and there were no error encured till now including the scaling error
        If getParameter("Corrosion").getStringValue = "Checked" Then
            ' Warnings alone do not stop the corrosion stage, but any error or critical message
            ' collected for this row does, including those from mapRow and the stages above. The
            ' point model is returned in every case, and AllowSimulation carries the decision.
            Dim erorWarning = (From m As TraceMessage In messageList Where m.EventType = TraceEventType.Error Or m.EventType = TraceEventType.Critical).FirstOrDefault
            If erorWarning IsNot Nothing Then
                pm.AllowSimulation = False
            End If
        Else
            pm.AllowSimulation = False
        End If

        Return pm
    End Function
    ''' <summary>
    ''' This_model transfer the cell value in the column of data to the parameter to which it is mapped
    ''' </summary>
    ''' <param name="row">The row for which mapping is applied.</param>
    ''' <param name="map">The map between column and parameter.</param>
    ''' <remarks></remarks>
    Private Sub mapRow(ByVal row As DataRow, ByVal map As DataColumnMapParameter)
        ' Writes one cell of the row into the clone. The five pipe-geometry names are looked up in
        ' the pipeline model and everything else in the case. String.Contains matches substrings,
        ' so any name contained in that text also goes to the pipeline model. Output parameters
        ' are never overwritten.
        Dim p As AbstractParameter = Nothing
        If "Section Diameter,Section Inclination,Pipe Roughness,Pipe Thickness,Pipe Conductivity".Contains(map.ParamName) Then
            p = cloneCase.getModel(NameList.MODEL_TYPE_PIPELINE).getParameter(map.ParamName)
        Else
            p = cloneCase.getParameter(map.ParamName)
        End If

        If p IsNot Nothing AndAlso p.IsOutput Then Exit Sub
        If p IsNot Nothing Then
            If TypeOf p Is Parameter Then
                ' A mapped column that is absent from the data only produces a warning, and the
                ' parameter keeps its current value.
                If Not row.Table.Columns.Contains(map.ColumnName.ToString) Then
                    If map.ColumnName.ToString.StartsWith("ï»¿") Then
                        map.ColumnName = map.ColumnName.Substring(3)
                    End If
                    Trace.WriteLine(String.Format("Column name {0} is not present in data set.", map.ColumnName), TraceEventType.Warning.ToString)
                    Exit Sub
                End If

                Try
                    ' An empty cell or the text "Null" is warned about and skipped, and the
                    ' parameter keeps its current value.
                    If row.Item(map.ColumnName).ToString = "" Or row.Item(map.ColumnName).ToString = "Null" Then
                        Trace.WriteLine("Parameter " + p.ParamName + " with null value is not mapped.", TraceEventType.Warning.ToString)
                        Return
                    End If

                    Dim dValue As Double = 0
                    Try
                        ' Double.Parse uses the current culture and allows thousands separators. A
                        ' cell such as "1,5" therefore reads as 1.5 where the comma is the decimal
                        ' separator, and as 15 where it groups thousands. An unparsable cell is
                        ' traced as an error, which stops the corrosion stage for the row.
                        dValue = Double.Parse(row.Item(map.ColumnName).ToString)
                    Catch ex As Exception
                        Trace.WriteLine("Value of parameter " + row.Item(map.ColumnName).ToString + " is not a number.", TraceEventType.Error.ToString)
                        Return
                    End Try

                    If DBNull.Value.Equals(dValue) Then Return

                    'setting value of parmater 
                    If map.ColumnUnit IsNot Nothing Then
                        ' The value is converted to the parameter's base unit only when the column
                        ' unit differs from it and is one of the parameter's own units; a column
                        ' unit outside that list leaves the number unconverted. When the parameter
                        ' has a depending parameter, that parameter's current value in the clone
                        ' is also passed to convertFrom.
                        If map.ColumnUnit.getName <> CType(p, Parameter).getBaseUnitName And CType(p, Parameter).getParameterUnits.Contains(map.ColumnUnit) Then
                            If CType(p, Parameter).getDependingParam Is Nothing Then
                                dValue = Unit.getUnit(CType(p, Parameter).getBaseUnitName).convertFrom(dValue, map.ColumnUnit)
                            Else
                                dValue = Unit.getUnit(CType(p, Parameter).getBaseUnitName).convertFrom(dValue, map.ColumnUnit, CType(p, Parameter).getDependingParam().getDoubleValue)
                            End If
                        End If

                        ' Messages of this row's earlier maps stay, so their errors still stop the run.
                        Dim earlierMessages As Integer = messageList.Count
                        Try
                            ' A pipe-geometry value is written to the same-named parameters of the
                            ' flow model and, when present, of the condensation model, rather than
                            ' to the pipeline parameter found above.
                            If "Section Diameter,Section Inclination,Pipe Roughness,Pipe Thickness,Pipe Conductivity".Contains(map.ParamName) Then
                                p = cloneCase.getModel(NameList.MODEL_TYPE_FLOW_MODEL).getParameter(map.ParamName.ToString)
                                p.setValue(dValue, False)
                                If cloneCase.getModel(NameList.MODEL_TYPE_CONDENSATION) IsNot Nothing Then
                                    p = cloneCase.getModel(NameList.MODEL_TYPE_CONDENSATION).getParameter(map.ParamName.ToString)
                                    p.setValue(dValue, False)
                                End If
                            Else
                                p.setValue(dValue, False)
                            End If
                        Catch ex As OutOfHardLimitsException
                            ' A value outside the hard limits is clamped to the nearer bound and
                            ' set again; for example, -5 against a lower bound of 0 becomes 0. The
                            ' messages traced by the failed attempt are removed and a single
                            ' warning naming the record takes their place, so the clamp alone
                            ' leaves only a warning.
                            If dValue < CType(p, Parameter).getHardLowerBound Then
                                dValue = CType(p, Parameter).getHardLowerBound
                            ElseIf dValue > CType(p, Parameter).getHardUpperBound Then
                                dValue = CType(p, Parameter).getHardUpperBound
                            End If
                            p.setValue(dValue, False)
                            messageList.RemoveRange(earlierMessages, messageList.Count - earlierMessages)
                            Trace.WriteLine("Record " + mCurrentRecord.ToString + ": Value of parameter " + p.ParamName + " is adjusted to " + dValue.ToString + " to be within the hard limit.",
                                            TraceEventType.Warning.ToString)
                        End Try
                    Else
                        Trace.WriteLine(String.Format("Unit name {0} is not a valid unit.", map.ColumnUnit.getName), TraceEventType.Warning.ToString)
                    End If

                Catch ex As Exception
                    ' Any other failure while setting the value is traced as an error, which stops
                    ' the corrosion stage for the row.
                    Trace.WriteLine("Error in entering value for parameter " + p.ParamName, TraceEventType.Error.ToString)
                End Try
            ElseIf TypeOf p Is OptionParameter Then
                Try
                    ' A non-integer cell is traced as an error of the row.
                    Dim tempV As Integer = Integer.Parse(row.Item(map.ColumnName).ToString)
                    ' The cell counts the enabled options only, as a case file saves the selection.
                    p.setValue(CType(p, OptionParameter).getOptions()(tempV))
                Catch ex As Exception
                    Trace.WriteLine("Error in entering value for option parameter " + p.ParamName, TraceEventType.Error.ToString)
                End Try
            ElseIf TypeOf p Is StringParameter Then
                ' String parameters take the cell text unchanged.
                Dim tempV As String = row.Item(map.ColumnName).ToString
                Try
                    p.setValue(tempV)
                Catch ex As Exception
                    Trace.WriteLine("Error in entering value for string parameter " + p.ParamName, TraceEventType.Error.ToString)
                End Try
            Else
                ' Other parameter types produce only a warning, as does a name found in neither
                ' the case nor the pipeline model.
                Trace.WriteLine("Parameter " + p.ParamName + " is of type which could not be handled while applying mapping.", TraceEventType.Warning.ToString)
            End If
        Else
            Trace.WriteLine("Mapping for parameter " + map.ParamName + " is not applied as the parameter is not found.", TraceEventType.Warning.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Information and other lower-level messages are dropped, so the row's list holds only what
    ''' getStatus and the corrosion check look at.
    ''' </summary>
    Private Sub onMessageReceived(ByVal sender As Object, ByVal e As TraceEventArg)
        If e.Item.EventType = TraceEventType.Error Or e.Item.EventType = TraceEventType.Critical Or e.Item.EventType = TraceEventType.Warning Then messageList.Add(e.Item)

    End Sub

    ''' <summary>
    ''' A writer with no base stream ends the call before anything is stored, so the row's messages
    ''' carry over into the next row's list. messageStore.Add throws on a repeated key, so each
    ''' index can be saved only once per prepareSimulation.
    ''' </summary>
    Protected Overrides Sub saveCurrentSimuResult(ByVal fs As System.IO.StreamWriter, ByVal rate As Double)
        If fs.BaseStream Is Nothing Then Exit Sub
        'addStatus to index
        messageStore.Add(combinIndex, Me.messageList.ToArray)
        'Reset messages for next simulation
        messageList = New List(Of TraceMessage)
        'Inform onSimu listeners to update status of simulation run 

        Try
            ' Each DataSourceListener receives the record, the status and the messages of the row
            ' just stored. An exception from any of them is traced, and the output line is still
            ' written.
            For Each listener As IListener In mModelListener
                If TypeOf (listener) Is DataSourceListener Then CType(listener, DataSourceListener).onSimulationProgress(mCurrentRecord, getStatus(combinIndex), getMessages(combinIndex))
            Next
        Catch ex As Exception
            Trace.WriteLine("Exception was thrown in onSimulationProgress of some DataSourceListener." & ex.Message, TraceEventType.Error.ToString)
        End Try

        ' The line starts with the one-based row number, the record and the status name, followed
        ' by one field per enabled and selected output in list order. With ";" as separator, for
        ' example: "3;12-3;proper;0.42".
        Dim output As String = ""
        output &= (combinIndex + 1).ToString & CorrosionModel.listSeparator
        If [record].Length > 0 Then output &= [record] & CorrosionModel.listSeparator Else output &= mCurrentRecord & CorrosionModel.listSeparator

        output &= getStatus(combinIndex).ToString & CorrosionModel.listSeparator
        For Each ppp As ListParameterItem In getOutputOptions.Items
            Try
                If Not ppp.Enabled Or Not ppp.Selected Then Continue For
                If ppp.Name = "Corrosion Rate" Then
                    output &= rate.ToString
                    output &= CorrosionModel.listSeparator
                    Continue For
                ElseIf ppp.Name = "Point Run" Then
                    ' Point Run adds no field. Instead it stores a result built on a copy of the
                    ' point model's case. When simulationPerformed is set, the result points to a
                    ' temp file named from the zero-based index, so the third row uses
                    ' "Point_Combination_2.output" while its row field reads 3.
                    Dim outputCase As AbstractCase = CType(CType(mCurSinglePModel, AbstractModel).getCorrosionCase().Clone, AbstractCase)
                    Dim pointResult As New postprocessing.SinglePointModelResult(outputCase)
                    If simulationPerformed Then
                        Dim simuResultFile As String = "Point_Combination_" & combinIndex.ToString & ".output"
                        pointResult.OutputPath = edu.obrelia.zalbemex.modeling.controller.DataController.getCorrosionCase.fileManager.mtempFolderPath & simuResultFile
                        simulationPerformed = False
                    End If
                    batchResult.addPointResult(combinIndex, pointResult)
                    Continue For
                Else
                    ' Other outputs are read by name from the point model's case, and a name the
                    ' case lacks is written as 0.
                    Dim p As AbstractParameter = CType(mCurSinglePModel, AbstractModel).getCorrosionCase.getParameter(ppp.Name)
                    If p IsNot Nothing Then
                        output &= p.getStringValue()
                    Else
                        output &= 0.0
                    End If
                    output &= CorrosionModel.listSeparator
                End If
            Catch ex As Exception
                Trace.WriteLine("Error in printing the parameter " & ppp.Name, TraceEventType.Error.ToString)
            End Try
        Next
        ' Row, record and status always come first, so there is always a trailing separator to
        ' strip.
        fs.WriteLine(output.Remove(output.Length - CorrosionModel.listSeparator.Length))
        Trace.WriteLine(String.Format("Row {0} is completed.", combinIndex + 1), TraceEventType.Information.ToString)
    End Sub

    Public Overrides Function wasSimulationSuccess() As Boolean
        ' The run counts as a success only when combinIndex has reached the number of rows copied
        ' by prepareSimulation.
        If totalCombins = combinIndex Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' returns the refernce to the outputs parameter list list_parmeters  * This_model will allow multitype to be a output parameter in future if possible
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function getOutputOptions() As ListParameter
        Return CType(getParameter(NameList.OUTPUT_OPTIONS), ListParameter)
    End Function

    Public Overrides Sub simulationfinished()
        ' After the listener is removed, the next prepareSimulation registers it and attaches
        ' onMessageReceived again. Without this call, later runs keep the existing listener and
        ' handler.
        MyBase.simulationfinished()
        'Remove the batch message listener.
        If edu.obrelia.zalbemex.modeling.controller.DataController.TraceManager.getTraceListener("BatchRunMessageListener") IsNot Nothing Then
            edu.obrelia.zalbemex.modeling.controller.DataController.TraceManager.removeTraceListener("BatchRunMessageListener")
        End If
    End Sub
End Class
End Namespace
