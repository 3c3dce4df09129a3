' Keeps the simulation results of one model result and saves them as XML text in a single string
' parameter. prepareForSave wraps the live list in WellcorpSimulationResultGroup and serializes it
' into SIMULATION_RESULTS. readSubModels reads that text back and rebuilds each result with this
' object as its parent. Each WellcorpSimulationResult owns a tree of groups and parameter nodes,
' which getAllResults flattens into a DataTable with one column per parameter node. Tree changes
' reach the model's listeners through notifyListenersParamResultsTreeChanged.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Imports System.Xml.Serialization
Imports System.IO

Namespace postprocessing

Public Class WellcorpModelResult : Inherits LineModelResult

    ''' <summary>
    ''' Live list of results; it is what gets serialized on save and what name lookups search.
    ''' </summary>
    Private _simResults As List(Of WellcorpSimulationResult)
    ''' <summary>
    ''' Next number to try per simulation mode, created on first use by getDefaultSimulationName; it
    ''' is not saved, so it restarts at 1 for each new instance.
    ''' </summary>
    Private _simulationIndex As Dictionary(Of MultiPlexModel.SimulationMode, Integer)

    Public Sub New(ByVal cc As AggregateModel)
        MyBase.New(cc)
        ModelName = NameList.MODEL_NAME_WELLCORP_MODEL_RESULT
        _simResults = New List(Of WellcorpSimulationResult)

        ' Registered parameter that carries the serialized XML of all results, so the results are
        ' stored with the rest of the model's parameters.
        Dim param As New StringParameter(Me, NameList.SIMULATION_RESULTS)
        Me.addParameter(param)
    End Sub

    Public ReadOnly Property SimulationResults As List(Of WellcorpSimulationResult)
        Get
            ' Returns the list itself, not a copy, so callers that add or remove entries change
            ' what the next save writes.
            Return _simResults
        End Get
    End Property

    Private Sub saveSimulationResults()
        ' Wrapping the list gives the serializer one root object whose ResultList holds every
        ' result.
        Dim sg = New WellcorpSimulationResultGroup(_simResults)
        Dim serial As New XmlSerializer(GetType(WellcorpSimulationResultGroup))


        Using textWriter As New StringWriter()
            serial.Serialize(textWriter, sg)
            'saving simulation results
            Dim xmlString = textWriter.ToString()
            ' The whole XML text replaces the parameter's previous value, so results removed from
            ' the list disappear from the saved model.
            getParameter(NameList.SIMULATION_RESULTS).setValue(xmlString, True, True, False, False)
        End Using

    End Sub

    Private Sub loadSimulationResults()
        Try
            Dim xmlString As String = getParameter(NameList.SIMULATION_RESULTS).getStringValue()
            ' Empty text means nothing was saved, so the list is reset to empty rather than
            ' parsed.
            If xmlString.Length = 0 Then
                _simResults = New List(Of WellcorpSimulationResult)
                Exit Sub
            End If

            Dim serial As New XmlSerializer(GetType(WellcorpSimulationResultGroup))
            Dim l As New List(Of WellcorpSimulationResult)

            Using textReader As New StringReader(xmlString)
                ' Deserialized entries come from the parameterless constructor, with no parent and
                ' no point-result list; each is rebuilt with the full constructor and keeps only
                ' its name, mode and parameter result tree.
                Dim simGroup = CType(serial.Deserialize(textReader), WellcorpSimulationResultGroup)
                For Each res In simGroup.ResultList
                    Dim restored As New WellcorpSimulationResult(res.SimulationName, res.SimulationMode, Me)
                    restored.ParamResultsGroup = res.ParamResultsGroup
                    l.Add(restored)
                Next
                ' The list is swapped only after every entry is rebuilt, so when deserialization
                ' throws, the previous list stays in place.
                _simResults = l
            End Using

        Catch ex As Exception
            ' The exception is only traced and not rethrown, so a failed load leaves the model
            ' open with its earlier results.
            Trace.WriteLine("Could not load simulation results.", TraceEventType.Error.ToString)

        End Try
    End Sub

    Public Function getDefaultSimulationName(simMode As MultiPlexModel.SimulationMode) As String
        If _simulationIndex Is Nothing Then _simulationIndex = New Dictionary(Of MultiPlexModel.SimulationMode, Integer)

        If Not _simulationIndex.Keys.Contains(simMode) Then _simulationIndex.Add(simMode, 1)

        Dim namesDic As New Dictionary(Of MultiPlexModel.SimulationMode, String) From {
            {MultiPlexModel.SimulationMode.FlowOnly, "Chemistry/Flow"},
            {MultiPlexModel.SimulationMode.LineRun, "Line Run"},
            {MultiPlexModel.SimulationMode.LineRunKnownFe, "Line Run (Known Fe2+)"},
            {MultiPlexModel.SimulationMode.PointRun, "Point Run"},
            {MultiPlexModel.SimulationMode.SensitivityAnalysis, "Sensitivity"},
            {MultiPlexModel.SimulationMode.LineRunConstSFeCO3, "Known SFeCO3"},
            {MultiPlexModel.SimulationMode.MIC, "MIC"}
        }

        ' Numbering is per mode and starts at 1, e.g. two PointRun calls give "Point Run 1", then
        ' "Point Run 2". The counter lives only in memory, so names already used by loaded
        ' results are skipped. A mode missing from namesDic throws KeyNotFoundException
        ' here, before the counter is advanced.
        Dim result As String = namesDic(simMode) & " " & CStr(_simulationIndex.Item(simMode))
        ' Example: loaded results already include "Point Run 1" and the counter is 1, so the loop
        ' raises it to 2 and the candidate becomes "Point Run 2".
        Do While getSimResultByName(result) IsNot Nothing
            _simulationIndex(simMode) += 1
            result = namesDic(simMode) & " " & CStr(_simulationIndex.Item(simMode))
        Loop
        ' Advancing past the returned number makes the next call start one higher; in the example
        ' the counter ends at 3.
        _simulationIndex(simMode) += 1

        Return result
    End Function

    ''' <summary>
    ''' Declared without a return type, so callers receive the new result typed as Object; it is
    ''' already in the list when returned, so it is saved with the rest.
    ''' </summary>
    Public Function createNewSimulationResult(simMode As MultiPlexModel.SimulationMode)
        Dim simName As String = getDefaultSimulationName(simMode)
        Dim simRes As New WellcorpSimulationResult(simName, simMode, Me)
        _simResults.Add(simRes)

        Return simRes
    End Function

    Public Function getSimResultByName(name As String)
        ' Returns Nothing when no result has the name; with duplicate names the first one in list
        ' order wins.
        Return Me.SimulationResults.Select(Function(res) res).Where(Function(res) res.SimulationName = name).FirstOrDefault
    End Function

    Public Sub deleteSimulationResult(resultName As String)
        Dim res As WellcorpSimulationResult = Me.SimulationResults.Select(Function(r) r).Where(Function(r) r.SimulationName = resultName).FirstOrDefault

        If res IsNot Nothing Then Me.SimulationResults.Remove(res)
        ' Listeners are notified even when no result with that name was found.
        notifyListenersParamResultsTreeChanged()
    End Sub

    ''' <summary>
    ''' Goes through the inherited model listeners and calls only those that implement
    ''' ResultsTreeListener; others are skipped.
    ''' </summary>
    Public Sub notifyListenersParamResultsTreeChanged()
        If mModelListener IsNot Nothing Then
            For Each l In mModelListener
                Dim resultsTreeListener = TryCast(l, ResultsTreeListener)

                If resultsTreeListener IsNot Nothing Then
                    resultsTreeListener.onParamResultsTreeChanged()
                End If
            Next
        End If
    End Sub

    Public Overrides Sub prepareForSave()
        'Add in any endpoint data to be saved here.
        Dim simParam = CType(getParameter(NameList.SIMULATION_RESULTS), StringParameter)
        ' This must run before the model is written, because the parameter holds only the XML from
        ' the last call.
        saveSimulationResults()
    End Sub

    Public Overrides Function isFlotoolsReportPossible() As Boolean
        ' Returns False, so no report is offered for this model result.
        Return False
    End Function

    Public Overrides Sub readSubModels(ByVal inputDoc As XDocument)
        Dim xmlString As String = getParameter(NameList.SIMULATION_RESULTS).getStringValue
        ' Results come from the parameter's string value; when it is empty, the current list is
        ' left as it is.
        If xmlString.Length > 0 Then loadSimulationResults()

    End Sub

    Public Overrides Function getInstructionText(Optional tabName As String = Nothing) As String
        ' Returns only two line breaks, whatever tab is asked for.
        Dim result As String = vbCrLf + vbCrLf
        Return result
    End Function

End Class

''' <summary>
''' One named run of a given simulation mode: a saved tree of parameter results plus a list of point
''' results that lives only in memory.
''' </summary>
<Serializable()>
Public Class WellcorpSimulationResult
    ''' <summary>
    ''' Private and not serialized; set only by the full constructor and used to report tree changes
    ''' to the owning model.
    ''' </summary>
    Private _parent As WellcorpModelResult
    Private _simMode As MultiPlexModel.SimulationMode
    <XmlAttribute()>
    Property SimulationName As String
    ''' <summary>
    ''' Root group of the result tree, named after the simulation when the full constructor is used.
    ''' </summary>
    Private _paramResults As ResultTreeNodeGroup
    ''' <summary>
    ''' Exposed through PointResults, which is excluded from XML, so point results are lost on save
    ''' and load.
    ''' </summary>
    Private _pointResults As List(Of SinglePointModelResult)

    Sub New(simName As String, simMode As MultiPlexModel.SimulationMode, parent As WellcorpModelResult)
        Me.SimulationName = simName
        _simMode = simMode
        _pointResults = New List(Of SinglePointModelResult)
        _paramResults = New ResultTreeNodeGroup(Me.SimulationName, "")
        _parent = parent
    End Sub

    ''' <summary>
    ''' Used by the serializer; it leaves the parent and point-result list unset, which is why
    ''' loadSimulationResults rebuilds each entry with the full constructor.
    ''' </summary>
    Sub New()
    End Sub

    <XmlAttribute()>
    Public Property SimulationMode As MultiPlexModel.SimulationMode
        Set(value As MultiPlexModel.SimulationMode)
            _simMode = value
        End Set
        Get
            Return _simMode
        End Get
    End Property

    'Set of parameters specific to new WellcorpModelResults

    Public Property ParamResultsGroup As ResultTreeNodeGroup
        Set(value As ResultTreeNodeGroup)
            _paramResults = value
        End Set
        Get
            Return _paramResults
        End Get
    End Property

    Public Sub addItemToParamResults(ByVal node As AbstractResultTreeNode)
        ' The node goes into the root group, not into a nested group.
        _paramResults.addItem(node)
        ' The owning model's tree listeners are told after the node has been added.
        _parent.notifyListenersParamResultsTreeChanged()
    End Sub

    <XmlIgnore>
    Public ReadOnly Property PointResults As List(Of SinglePointModelResult)
        Get
            Return _pointResults
        End Get
    End Property

    Public Sub clearPointResults()
        _pointResults.Clear()
    End Sub

    ''' <summary>
    ''' Depth-first search by object identity (Is), not by name, so an equal but separate node is
    ''' not found; with no group given it starts at the root.
    ''' </summary>
    Public Function containsParamResult(ByVal result As AbstractParamResultNode, Optional ByVal group As ResultTreeNodeGroup = Nothing) As Boolean
        If group Is Nothing Then group = ParamResultsGroup

        For Each node In group.Items
            Dim pNode As AbstractParamResultNode = TryCast(node, AbstractParamResultNode)
            Dim gNode As ResultTreeNodeGroup = TryCast(node, ResultTreeNodeGroup)

            If pNode IsNot Nothing Then
                If pNode Is result Then
                    Return True
                End If
            ElseIf gNode IsNot Nothing Then
                ' Nested groups are searched recursively, and the search stops at the first match.
                If containsParamResult(result, gNode) Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Builds one column per parameter node, filled by position, so row k holds each node's k-th
    ''' value. Example: a node with 3 values and one with 2 give 3 rows, and the second column's
    ''' third cell stays DBNull. Two nodes whose column names match make Columns.Add throw
    ''' DuplicateNameException.
    ''' </summary>
    Public Function getAllResults() As DataTable
        Dim result As New DataTable

        ' Flat list of every parameter node in the tree, nested groups included.
        Dim allParamResults As List(Of AbstractParamResultNode) = ParamResultsGroup.getAllParamResults

        For Each node In allParamResults
            If TypeOf (node) Is ParamResultNode Then
                Dim paramNode = CType(node, ParamResultNode)
                'Add column

                'Name is the parameter name concatentated with unit, if there is any
                Dim name_ As String = paramNode.ParamName

                ' The unit is added only when the base unit name resolves to a real unit other
                ' than Unit.NULL, giving names such as "Pressure (bar)".
                If paramNode.BaseUnit IsNot Nothing AndAlso paramNode.BaseUnit IsNot edu.obrelia.zalbemex.util.units.Unit.NULL Then
                    name_ += String.Format(" ({0})", paramNode.BaseUnit.getName)
                End If

                result.Columns.Add(name_, Type.GetType("System.Double"))

                Dim rowCount As Integer = 0
                For Each val As Double In paramNode.getDoubleValues
                    ' A new row is added only when this column's values go past the rows made so
                    ' far by earlier columns.
                    If Not result.Rows.Count > rowCount Then
                        result.Rows.Add(result.NewRow)
                    End If
                    Dim row = result.Rows(rowCount)

                    row.Item(name_) = val
                    rowCount += 1
                Next
            Else
                ' Other node types become text columns named by ParamName alone, without a unit.
                result.Columns.Add(node.ParamName, Type.GetType("System.String"))

                Dim rowCount As Integer = 0
                For Each val As String In node.getStringValues
                    If Not result.Rows.Count > rowCount Then
                        result.Rows.Add(result.NewRow)
                    End If
                    Dim row = result.Rows(rowCount)

                    row.Item(node.ParamName) = val
                    rowCount += 1
                Next
            End If

        Next
        Return result
    End Function


End Class

''' <summary>
''' Root object for XML serialization of the result list.
''' </summary>
Public Class WellcorpSimulationResultGroup

    <XmlArrayItem(Type:=GetType(WellcorpSimulationResult))>
    Public Property ResultList As List(Of WellcorpSimulationResult)

    Public Sub New(ByVal resultList As IEnumerable(Of WellcorpSimulationResult))
        ' ToList copies the sequence into a new list, so later changes to the caller's list do not
        ' affect this group; the result objects themselves are shared.
        Me.ResultList = resultList.ToList
    End Sub

    Public Sub New()
    End Sub

End Class

''' <summary>
''' The XmlInclude attributes let the serializer write and read the derived node types when a
''' property is typed as this base class.
''' </summary>
<Serializable()>
<XmlInclude(GetType(AbstractParamResultNode))>
<XmlInclude(GetType(ResultTreeNodeGroup))>
Public MustInherit Class AbstractResultTreeNode

End Class

<Serializable()>
<XmlInclude(GetType(ParamResultNode))>
<XmlInclude(GetType(StringParamResultNode))>
Public MustInherit Class AbstractParamResultNode : Inherits AbstractResultTreeNode : Implements INotifier

    ''' <summary>
    ''' An empty value means no GUID has been assigned yet; the GUID property then creates one.
    ''' </summary>
    Private _guid As String = ""
    Private _listeners As List(Of IListener)

    Public MustOverride Sub addValue(ByVal value As Object)
    Public MustOverride Function getValues() As Object()
    Public MustOverride Function getDoubleValues() As Double()
    Public MustOverride Function getStringValues() As String()

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Protected Sub New(ByVal param As AbstractParameter)
        Me.ParamName = param.ParamName
        Me.DisplayName = param.DisplayName
        ' Each node built from a parameter gets a fresh GUID; deserialized nodes receive theirs
        ' through the GUID setter instead.
        _guid = getGUID()
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Parameter name
    ''' </summary>
    <XmlAttribute()>
    Public Property ParamName() As String

    ''' <summary>
    ''' Parameter display name
    ''' </summary>
    <XmlAttribute()>
    Public Property DisplayName() As String

    <XmlIgnore()>
    Public ReadOnly Property ValueCount As Integer
        Get
            ' Builds the full value array on every call just to count it.
            Return getValues.Count
        End Get
    End Property

    ''' <summary>
    ''' Get the GUID (globally unitque identifier) of this AbstractResult
    ''' </summary>
    <XmlAttribute()>
    Public Property GUID() As String
        Get
            ' Created on first read when none was set, for example a node made with the
            ' parameterless constructor and read from XML without a GUID attribute.
            If _guid = "" Then
                _guid = getGUID()
            End If
            Return _guid
        End Get
        Set(ByVal value As String)
            _guid = value
        End Set
    End Property

    ''' <summary>
    ''' Generate GUID
    ''' </summary>
    Private Function getGUID() As String
        Return System.Guid.NewGuid.ToString()
    End Function

    Public Overrides Function ToString() As String
        Return "ParamNode: " + Me.ParamName
    End Function

    Public Sub registerListener(ByVal vl As IListener) Implements INotifier.registerListener
        If _listeners Is Nothing Then
            _listeners = New List(Of IListener)()
        End If

        ' Duplicates are not checked, so a listener registered twice is called twice.
        _listeners.Add(vl)
    End Sub

    Public Sub removeListener(ByVal vl As IListener) Implements INotifier.removeListener
        If _listeners IsNot Nothing Then
            If _listeners.Contains(vl) Then
                _listeners.Remove(vl)
            End If
        End If
    End Sub

    Public Sub notifyListeners(ByVal msg As String) Implements INotifier.notifyListeners
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Clean the observer list
    ''' </summary>
    Public Sub clearListener() Implements INotifier.clearListener
        If _listeners IsNot Nothing Then _listeners.Clear()
    End Sub

    ''' <summary>
    ''' Only listeners that implement ParamResultNodeListener are called; others are ignored.
    ''' </summary>
    Public Sub notifyListenersItemsChanged()
        If _listeners IsNot Nothing Then
            For Each l In _listeners
                Dim rpl = TryCast(l, ParamResultNodeListener)
                If rpl IsNot Nothing Then
                    rpl.onParamResultValuesChanged()
                End If
            Next
        End If
    End Sub

    Protected Overridable Sub onNewItemAdded(ByVal item As Object)

    End Sub

    Private Sub onItemsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        notifyListenersItemsChanged()
    End Sub


End Class

''' <summary>
''' Numeric result node that stores its values in the parameter's base unit and converts them to the
''' selected unit system when read.
''' </summary>
<Serializable()>
Public Class ParamResultNode : Inherits AbstractParamResultNode
    <XmlAttribute()>
    Property UnitSystemName As String
    <XmlAttribute()>
    Property BaseUnitName As String

    ''' <summary>
    ''' List of values stored in the node. 
    ''' Values are stored in the base unit. 
    ''' </summary>
    Private _values As List(Of Double)

    Sub New(param As Parameter)
        MyBase.New(param)
        Me.UnitSystemName = param.UnitSystemName
        ' The base unit is recorded by name so it can be saved as an attribute and looked up again
        ' after loading.
        Me.BaseUnitName = param.getBaseUnitName()
        _values = New List(Of Double)
    End Sub

    Public Sub New()
    End Sub

    <XmlIgnore()>
    Public ReadOnly Property UnitSystemUnit As edu.obrelia.zalbemex.util.units.Unit
        Get
            ' Looked up on every access from the unit system selected at that moment, so the same
            ' node can report different units over time.
            Return edu.obrelia.zalbemex.util.units.UnitSystem.SelectedUnitSystem.getUnitByTypeName(Me.UnitSystemName)
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property BaseUnit As edu.obrelia.zalbemex.util.units.Unit
        Get
            ' Resolved by name on every access; it can be Nothing when the name matches no unit.
            Return edu.obrelia.zalbemex.util.units.Unit.getUnit(Me.BaseUnitName)
        End Get
    End Property

    Public Property Values() As List(Of Double)
        Set(ByVal value As List(Of Double))
            _values = value
        End Set
        Get
            Return _values
        End Get
    End Property

    ''' <summary>
    ''' Kept in step with the value list only by addValue; assigning Values does not refresh it.
    ''' </summary>
    Public Property ValuesArray As Double()

    Public Overrides Sub addValue(ByVal value As Object)
        ' This is an exact type check, so a boxed Integer such as 5 is rejected rather than
        ' widened.
        If Not TypeOf (value) Is Double Then Throw New Exception("Value type is not double.")
        _values.Add(value)
        ' The whole array is rebuilt on every added value, and then listeners are told the values
        ' changed.
        Me.ValuesArray = _values.ToArray
        notifyListenersItemsChanged()
    End Sub

    Public Overrides Function getValues() As Object()
        Return _values.Cast(Of Object).ToArray
    End Function

    Public Overrides Function getDoubleValues() As Double()
        Return _values.ToArray
    End Function

    Public Function getDoubleValuesInUnitSystemUnit() As Double()
        ' Sized from ValueCount; with no values the bound is -1, which gives an empty array.
        Dim result(ValueCount - 1) As Double
        Dim dblSet = getDoubleValues()

        Dim currentBaseUnit As edu.obrelia.zalbemex.util.units.Unit = BaseUnit

        ' Values are converted only when both units resolve; otherwise the stored base-unit values
        ' are copied unchanged.
        If currentBaseUnit IsNot Nothing And UnitSystemUnit IsNot Nothing Then
            For i = 0 To ValueCount - 1
                result(i) = UnitSystemUnit.convertFrom(dblSet(i), currentBaseUnit, False)
            Next
        Else
            For i = 0 To ValueCount - 1
                result(i) = dblSet(i)
            Next
        End If

        Return result
    End Function

    Public Function getCurrentUnitName() As String
        Dim currentBaseUnit As edu.obrelia.zalbemex.util.units.Unit = BaseUnit
        Dim currentSystemUnit As edu.obrelia.zalbemex.util.units.Unit = UnitSystemUnit
        ' The system unit name is used when both units resolve, otherwise the base unit name,
        ' otherwise an empty string.
        If currentBaseUnit IsNot Nothing And currentSystemUnit IsNot Nothing Then
            Return currentSystemUnit.getName()
        ElseIf currentBaseUnit IsNot Nothing Then
            Return currentBaseUnit.getName()
        Else
            Return ""
        End If
    End Function

    Public Overrides Function getStringValues() As String()
        ' CStr formats with the current culture, so 1.5 can become "1,5" on some systems.
        Return _values.Select(Function(v) CStr(v)).ToArray()
    End Function


End Class


End Namespace
