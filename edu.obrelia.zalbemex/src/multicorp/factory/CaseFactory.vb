' Builds corrosion case models and loads saved cases from XML input files, converting older files
' forward before they are read. createModel() takes the prototype case, limits each option
' parameter to a fixed set of enabled choices, picks defaults, registers the case with
' DataController and marks it new. The overload for a named case reuses that path and clears the
' chemistry, flow and corrosion submodels. It then points the file manager at the case, copies the
' input document, runs convertfile on the copy and hands the copy to the case. convertfile reads a
' version from a top-level comment and applies each convertfile_x step whose threshold is above
' it, oldest first, so later steps see the output of earlier ones.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.param
Imports edu.obrelia.zalbemex.multicorp.util.units
Imports edu.obrelia.zalbemex.multicorp.postprocessing
Imports edu.obrelia.zalbemex.util
Imports edu.obrelia.zalbemex.util.units

Imports System.Xml.Linq

Namespace multicorp.factory

''' <summary>
''' Both creating a new case and loading a saved one go through createModel(), so every case this
''' class returns has passed setCorrosionCase and performPostInitializationTasks.
''' </summary>
Public Class CaseFactory
    Inherits AbstractModelFactory

    ''' <summary>
    ''' Shared instance handed out by getCaseFactory; the constructor is public, so other instances
    ''' can exist, each with its own input document.
    ''' </summary>
    Private Shared caseFactory As CaseFactory

    'public var default getter/setter
    Private mcinput As XDocument

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Holds the converted copy of the last input file loaded through this instance by the
    ''' two-argument createModel; Nothing until then.
    ''' </summary>
    Public Property InputXML As XDocument
        Get
            Return mcinput
        End Get
        Set(ByVal value As XDocument)
            mcinput = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the shared instance on the first call and returns that same instance on every later
    ''' call.
    ''' </summary>
    Public Shared Function getCaseFactory() As CaseFactory
        If caseFactory Is Nothing Then
            caseFactory = New CaseFactory()
        End If
        Return caseFactory
    End Function

    ''' <summary>
    ''' Builds a new case from the prototype held by ProtoManager, prepares its option parameters
    ''' and passes it to DataController.setCorrosionCase before returning it.
    ''' </summary>
    Public Overrides Function createModel() As AbstractModel
        Dim m As AbstractCase = CType(ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_CORROSION_CASE), AbstractCase)
        ' Each of these six parameters first has every option disabled and then only index 0
        ' enabled, so the enable calls below start from a known state whatever the prototype held.
        Dim optionParameterNames() As String = {NameList.CORROSION_TYPE, NameList.FLOW_TYPE, NameList.SIMU_TYPE, NameList.SIMULATION_ENGINE, NameList.WALL_SIDE, NameList.GEOMETRY_TYPE}
        For Each paramName As String In optionParameterNames
            Dim param As OptionParameter = CType(m.getParameter(paramName), OptionParameter)
            Dim options() As String = param.getAllOptions()
            For Each o As String In options
                param.setOptionEnabled(o, False)
            Next
            param.setOptionEnabled(0, True)
        Next

        Dim corrosionTypeParam As OptionParameter = CType(m.getParameter(NameList.CORROSION_TYPE), OptionParameter)
        Dim flowTypeParam As OptionParameter = CType(m.getParameter(NameList.FLOW_TYPE), OptionParameter)
        Dim simuTpeParam As OptionParameter = CType(m.getParameter(NameList.SIMU_TYPE), OptionParameter)
        Dim geomParam As OptionParameter = CType(m.getParameter(NameList.GEOMETRY_TYPE), OptionParameter)
        Dim engineTypeParam As OptionParameter = CType(m.getParameter(NameList.SIMULATION_ENGINE), OptionParameter)
        Dim wallSideParam As OptionParameter = CType(m.getParameter(NameList.WALL_SIDE), OptionParameter)

        ' The options enabled up to the count test below decide whether that test picks a default
        ' for each parameter.
        geomParam.setOptionEnabled(AbstractCase.GeometryType.PIPE_LINE, True)

        corrosionTypeParam.setOptionEnabled(AbstractCase.CorrosionType.MULTICORP, True)

        flowTypeParam.setOptionEnabled(AbstractCase.FlowType.GAS_LIQUID_FLOW, True)
        simuTpeParam.setOptionEnabled(AbstractCase.SimuType.MODEL, True)
        simuTpeParam.setOptionEnabled(AbstractCase.SimuType.PARAMETRIC, True)
        engineTypeParam.setOptionEnabled(AbstractCase.EngineType.JAVASCRIPT, True)

        ' The engine value is set while its options are already restricted, and then the parameter
        ' itself is marked disabled.
        engineTypeParam.setValue(AbstractCase.EngineType.JAVASCRIPT, False, True, False, False)
        engineTypeParam.IsEnabled = False

        ' For each of these four parameters, when getOptions returns exactly two entries, index 1
        ' is selected; with any other count the parameter keeps its current selection. The engine
        ' and wall side parameters are not part of this step.
        For Each param As OptionParameter In {corrosionTypeParam, flowTypeParam, simuTpeParam, geomParam}
            If param.getOptions.Count = 2 Then
                Call param.setOption(1)
            End If
        Next

        ' The other types the factories build are offered after the defaults above: point and
        ' well geometry, water flow (the edition allows no other flow), FREECORP corrosion, and
        ' the steady-state, transient, batch and inhibited simulations.
        geomParam.setOptionEnabled(AbstractCase.GeometryType.Point, True)
        geomParam.setOptionEnabled(AbstractCase.GeometryType.Well, True)
        flowTypeParam.setOptionEnabled(FlowModel.FlowType.Water_Flow, True)
        corrosionTypeParam.setOptionEnabled(AbstractCase.CorrosionType.Freecorp, True)
        For Each t As CorrosionModel.SimulationModelType In {CorrosionModel.SimulationModelType.FreecorpSteadyState, CorrosionModel.SimulationModelType.FreecorpMode,
                                                            CorrosionModel.SimulationModelType.Batch, CorrosionModel.SimulationModelType.InhibitedPoint}
            simuTpeParam.setOptionEnabled(t, True)
        Next

        ' Registration comes before performPostInitializationTasks, so those tasks run on a case
        ' that DataController already holds.
        Call DataController.setCorrosionCase(CType(m, AggregateModel))

        m.performPostInitializationTasks()

        ' CASE_NEW is set last; the loading overload replaces it with CASE_LOAD once the file has
        ' been read.
        CType(m, AggregateModel).CASE_ACTION = AggregateModel.CaseAction.CASE_NEW

        Return m

    End Function

    ''' <summary>
    ''' Loads a saved case into a fresh case built by createModel(), which has already registered it
    ''' with DataController. Any exception from reading, conversion or readInputValue reaches the
    ''' caller, and the success trace line is written only after every step has returned.
    ''' </summary>
    Public Overloads Function createModel(ByVal caseName As String, ByVal casePath As String) As AbstractCase
        Trace.WriteLine("Loading case: " & caseName, TraceEventType.Information.ToString)

        Dim m As AbstractCase = createModel()

        ' Each clear is guarded, so a submodel missing from the prototype is simply passed over.
        If (m.getModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL) IsNot Nothing) Then
            m.clearModel(NameList.MODEL_TYPE_CHEMISTRY_MODEL)
        End If

        If (m.getModel(NameList.MODEL_TYPE_FLOW_MODEL) IsNot Nothing) Then
            m.clearModel(NameList.MODEL_TYPE_FLOW_MODEL)
        End If

        If (m.getModel(NameList.MODEL_TYPE_CORROSION_MODEL) IsNot Nothing) Then
            m.clearModel(NameList.MODEL_TYPE_CORROSION_MODEL)
        End If

        ' Results held by CorrosionResultManager are dropped before the file structure for the new
        ' case is set.
        CorrosionResultManager.clearInstance()
        CType(m, AggregateModel).fileManager.setFileStructure(caseName, casePath)
        ' changeCaseEntry reads CaseID after setFileStructure has run with the case name and path,
        ' so these two calls must stay in this order.
        DataController.changeCaseEntry(CType(m, AggregateModel).fileManager.CaseID)

        Dim incoming_mcinput As New XDocument()
        ' The input is read from the InputFilePath that the file manager holds after
        ' setFileStructure.
        incoming_mcinput = CType(m, AggregateModel).fileManager.getInputStream(CType(m, AggregateModel).fileManager.InputFilePath)

        'Create a copy of the input file and bring it up to the current version
        Dim mcinput = New XDocument(incoming_mcinput)
        ' The converters read the document as loaded and write into the copy; XDocument's copy
        ' constructor makes a deep copy, so edits to the copy do not reach the loaded document.
        ' convertfile_5_1_204 does, however, edit pipe section elements of the loaded document
        ' directly.
        convertfile(incoming_mcinput, mcinput)
        Me.InputXML = mcinput

        ' readInputValue gets the converted copy, never the document as loaded; identifyState
        ' follows once the values are in place.
        m.readInputValue(mcinput)
        m.identifyState()

        CType(m, AggregateModel).CASE_ACTION = AggregateModel.CaseAction.CASE_LOAD

        Trace.WriteLine("Loaded case file successfully", TraceEventType.Information.ToString)

        Return m
    End Function

    ''' <summary>
    ''' Finds a version comment among the document's top-level nodes and runs each step whose
    ''' threshold is greater than that version, in ascending order. For a comment reading "Multicorp
    ''' Xml Input File 5.5.2", the steps for 5.1.204, 5.2.104, 5.3.3 and 5.5.2 are skipped, because
    ''' 5.5.2 is not below any of those, and the 5.5.3 and 5.6.0 steps run. A file with no parsable
    ''' version comment gets no conversion at all.
    ''' </summary>
    Public Sub convertfile(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        ' Nodes yields only the direct children of the document, so a comment nested inside an
        ' element is never examined.
        Dim nodeList As IEnumerable(Of XNode) = oldXML.Nodes

        ' Every top-level comment that parses as a version starts its own run of the steps.
        For Each node As XNode In nodeList
            If TypeOf node Is XComment Then
                Dim comment As XComment = CType(node, XComment)
                ' A comment that is no version is skipped. An exception from a conversion step
                ' passes on to the caller, so a half-converted file is not read as valid.
                Dim version As Version = Nothing
                Try

                    ' The prefix text is removed, the rest is trimmed and parsed by
                    ' System.Version, which needs at least major and minor parts: "5.3" parses,
                    ' while a lone "5" or other text throws and leaves version Nothing, which the
                    ' filter below catches.
                    version = New Version(comment.Value.Replace("Multicorp Xml Input File", "").Trim())
                    Dim tempversion = New Version("5.1.204")
                    ' System.Version compares part by part: 5.1.99 is below 5.1.204 and runs this
                    ' step, 5.2.0 does not, and a two-part "5.1" counts as below because its
                    ' missing build part is -1.
                    If version < tempversion Then
                        convertfile_5_1_204(oldXML, newXML)
                    End If
                    tempversion = New Version("5.2.104")
                    If version < tempversion Then
                        convertfile_5_2_104(oldXML, newXML)
                    End If
                    tempversion = New Version("5.3.3")
                    If version < tempversion Then
                        convertfile_5_3_003(oldXML, newXML)
                    End If
                    tempversion = New Version("5.5.1")
                    tempversion = New Version("5.5.2")
                    If version < tempversion Then
                        convertfile_5_5_001(oldXML, newXML)
                    End If
                    tempversion = New Version("5.5.3")
                    If version < tempversion Then
                        convertfile_5_5_003(oldXML, newXML)
                    End If
                    tempversion = New Version("5.6.0")
                    If version < tempversion Then
                        convertfile_5_6_000(oldXML, newXML)
                    End If

                Catch ex As Exception When version Is Nothing
                    'This is typically because the comment does not represent a version number for the input file
                End Try

            End If

        Next

    End Sub

    ''' <summary>
    ''' Restructures pipe sections for 5.1.204. Each PipeSection ParamGroup becomes a ParamRow and
    ''' its column groups shift right by one. The first column is rebuilt from the old first
    ''' column's parameters, and the old Pipe Properties group becomes the second column. The rows
    ''' are then gathered into a new PipeLine model, with a Corrosion Result model placed after it.
    ''' </summary>
    Public Sub convertfile_5_1_204(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        'Basic structure changes:
        '1. Add ParamGroup for PipeSection, add "Length and Inclination" ParamGroup and "PipeSection_col1" ParamGroup to PipeSection
        '2. Create PipeLine Control Panel param table in Model for Pipeline Model
        '3. Place the new pipeline and result models after the condensation model, or after the flow model if there is none

        'Remove the old pipeline model
        Dim allPipeModels As IEnumerable(Of XElement) = newXML.Descendants(XName.Get("Model", ""))
        ' The old pipeline model is removed from the copy only; the sections below are taken from
        ' the loaded document, which still holds them.
        Dim badPipeLineModel As XElement = allPipeModels.Where(Function(model) model.@className = "edu.obrelia.zalbemex.multicorp.linetopography.PipeLineModel").FirstOrDefault()
        If badPipeLineModel IsNot Nothing Then badPipeLineModel.Remove()


        'Now make new pipeline model

        Dim pipeLineModel As XElement
        Dim allSectionToPrep As New List(Of XElement)

        ' The sections are found and edited inside the loaded document, not the copy, and those
        ' edits remain in oldXML for the later steps that read it.
        For Each section In oldXML.Descendants(XName.Get("ParamGroup", "")).Where(Function(element) element.@className = "edu.obrelia.zalbemex.multicorp.linetopography.PipeSection")
            section.Name = "ParamRow"
            ' col3 is moved to col4 before col2 is renamed to col3, so this lookup can only find
            ' the group that was col3 on entry.
            Dim col3Group As XElement = section.Descendants(XName.Get("ParamGroup", "")).Where(Function(s3) s3.@name = "PipeSection_col3").FirstOrDefault()
            If col3Group IsNot Nothing Then
                col3Group.Attribute(XName.Get("name")).SetValue("PipeSection_col4")
                col3Group.Attribute(XName.Get("displayOrder")).SetValue("4")
            End If

            Dim col2Group As XElement = section.Descendants(XName.Get("ParamGroup", "")).Where(Function(s1) s1.@name = "PipeSection_col2").FirstOrDefault()
            If col2Group IsNot Nothing Then
                col2Group.Attribute(XName.Get("name")).SetValue("PipeSection_col3")
                col2Group.Attribute(XName.Get("displayOrder")).SetValue("3")
            End If

            ' The old first column is detached but keeps its children, so the getParameter calls
            ' in the literal below still find them; each found parameter already has a parent, so
            ' embedding it stores a copy.
            Dim col1Group As XElement = section.Descendants(XName.Get("ParamGroup", "")).Where(Function(s1) s1.@name = "PipeSection_col1").FirstOrDefault()
            If col1Group IsNot Nothing Then
                col1Group.Remove()
                ' Section Input Type is created fresh with selection 0 rather than taken from the
                ' old column.
                section.Add(
                    <ParamGroup className="edu.obrelia.zalbemex.multicorp.basemodel.ParamGroup" displayName="" name="PipeSection_col1" displayOrder="1">
                        <ParamGroup className="edu.obrelia.zalbemex.multicorp.basemodel.ParamGroup" displayName="" name="Pipe Section Design" displayOrder="1">
                            <ParamGroup className="edu.obrelia.zalbemex.multicorp.basemodel.ParamGroup" displayName="" name="Length and Inclination" displayOrder="1">
                                <%= getParameter(col1Group, "Section Inclination") %>
                                <%= getParameter(col1Group, "Section Length") %>
                                <Parameter className="edu.obrelia.zalbemex.multicorp.param.OptionParameter" name="Section Input Type" paramTemplateName="" currentSelection="0"/>
                            </ParamGroup>
                            <ParamGroup className="edu.obrelia.zalbemex.multicorp.basemodel.ParamGroup" displayName="" name="Start Point" displayOrder="2">
                                <%= getParameter(col1Group, "Start X") %>
                                <%= getParameter(col1Group, "Start Y") %>
                            </ParamGroup>
                            <ParamGroup className="edu.obrelia.zalbemex.multicorp.basemodel.ParamGroup" displayName="" name="End Point" displayOrder="2">
                                <%= getParameter(col1Group, "End Y") %>
                                <%= getParameter(col1Group, "End X") %>
                            </ParamGroup>
                        </ParamGroup>
                    </ParamGroup>)
            End If

            ' Pipe Properties is looked up inside the detached old first column and only when that
            ' column existed; without it no second column is made.
            Dim pipeProps As XElement = If(col1Group Is Nothing, Nothing, col1Group.Descendants(XName.Get("ParamGroup", "")).Where(Function(pp) pp.@name = "Pipe Properties").FirstOrDefault())
            If pipeProps IsNot Nothing Then
                ' Inclination and length were already copied into the new first column, so they
                ' are removed here to keep them out of the second column.
                getParameter(pipeProps, "Section Inclination").Remove()
                getParameter(pipeProps, "Section Length").Remove()
                section.Add(
                    <ParamGroup className="edu.obrelia.zalbemex.multicorp.basemodel.ParamGroup" displayName="" name="PipeSection_col2" displayOrder="2">
                        <%= pipeProps %>
                    </ParamGroup>
                )
            End If


            allSectionToPrep.Add(section)
        Next

        ' Each collected section still has a parent in the loaded document, so the ParamTable
        ' receives copies of the edited rows.
        pipeLineModel =
            <Model className="edu.obrelia.zalbemex.multicorp.linetopography.PipeLineModel" name="PipeLine" displayName="">
                <ParamTable className="edu.obrelia.zalbemex.multicorp.basemodel.ParamTable" displayName="" name="Pipeline Control Panel" displayOrder="1">
                    <%= allSectionToPrep.ToArray() %>
                </ParamTable>
            </Model>

        Dim modelsToAdd() As XElement = {pipeLineModel,
                                         New XElement(<Model className="edu.obrelia.zalbemex.multicorp.postprocessing.LineModelResult" name="Corrosion Result" displayName="Post Processing">
                                                          <Note>Enter Note here...</Note>
                                                      </Model>)}
        Dim pipeResultModel As XElement = newXML.Descendants(XName.Get("Model", "")).Where(Function(model) model.@className = "edu.obrelia.zalbemex.multicorp.condensation.CondensationModel").FirstOrDefault()

        If pipeResultModel IsNot Nothing Then
            pipeResultModel.AddAfterSelf(modelsToAdd)
        Else
            ' The name FlowModel is still present here because convertfile_5_3_003, which renames
            ' flow models, runs after this step; when neither a condensation model nor a model of
            ' that name exists, the two new models are not added.
            Dim flowModel As IEnumerable(Of XElement) = newXML.Descendants(XName.Get("Model", "")).Where(Function(model) model.@name = "FlowModel")
            If flowModel.Count > 0 Then
                flowModel.FirstOrDefault.AddAfterSelf(modelsToAdd)
            End If
        End If

        ' The query is evaluated at Count, after the insertion above, so an inserted Corrosion
        ' Result model brings its own Note and stops the loop; every model is given a note only
        ' when nothing was inserted and the file had no Note.
        Dim noteModel = From model In newXML.Descendants(XName.Get("Note", ""))
                        Select model

        If noteModel.Count = 0 Then
            For Each nod As XElement In newXML.Descendants(XName.Get("Model", ""))
                nod.Add(
                    <Note/>,
                    "Enter Note here..."
                )
            Next
        End If

    End Sub

    ''' <summary>
    ''' Moves ParamTable and ParamRow class names to the modeling.basemodel namespace and renames
    ''' pipe sections. The ParamTable written by convertfile_5_1_204 carries the old multicorp class
    ''' name, so running this step after it updates that table too.
    ''' </summary>
    Private Sub convertfile_5_2_104(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        'model classes were moved around.   Change ParamTable class and ParamRow class to "edu.obrelia.zalbemex.modeling.basemodel.***"
        For Each table As XElement In newXML.Descendants(XName.Get("ParamTable", ""))
            If table.@className = "edu.obrelia.zalbemex.multicorp.basemodel.ParamTable" Then
                table.@className = "edu.obrelia.zalbemex.modeling.basemodel.ParamTable"
            End If
        Next

        ' Pipe section rows keep their PipeSection class name, so this loop leaves them as they
        ' are and only generic rows change.
        For Each table As XElement In newXML.Descendants(XName.Get("ParamRow", ""))
            If table.@className = "edu.obrelia.zalbemex.multicorp.basemodel.ParamRow" Then
                table.@className = "edu.obrelia.zalbemex.modeling.basemodel.ParamRow"
            End If
        Next

        'section name should be changed to "Section #" instead of just "#"
        For Each table As XElement In newXML.Descendants(XName.Get("ParamRow", ""))
            ' Only pipe sections are renamed; other rows may have any name.
            If table.@className <> "edu.obrelia.zalbemex.multicorp.linetopography.PipeSection" Then Continue For
            ' The final character of the name must be a digit, or CInt below throws and the
            ' conversion stops.
            Dim lastchar As String = table.@name(table.@name.Length - 1)
            Dim displayOrder As Integer = table.@displayOrder

            ' A row named "2" with displayOrder 3 compares 2 with 3, differs, and is renamed
            ' "Section 2"; a row named "3" with displayOrder 3 keeps its name. Only the last
            ' character is compared, so "12" with displayOrder 2 also stays as it is.
            If Not CInt(lastchar) = displayOrder Then
                If table.@className = "edu.obrelia.zalbemex.multicorp.linetopography.PipeSection" Then
                    ' The new number is displayOrder minus one, so displayOrder 1 gives "Section
                    ' 0".
                    table.@name = "Section " & (CInt(table.@displayOrder) - 1)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Carries HCO3- into alkalinity when the pH Calculation selection is 1, then gives the flow
    ''' model and the corrosion model the names that match their classes.
    ''' </summary>
    Private Sub convertfile_5_3_003(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        'Carry the old HCO3- value over to alkalinity when pH is calculated
        Dim pumPara As XElement = newXML.Descendants(XName.Get("Parameter", "")) _
            .Where(Function(p) p.@name = "pH Calculation").FirstOrDefault()

        If pumPara IsNot Nothing Then
            If pumPara.@currentSelection = "1" Then

                ' HCO3- is read from the loaded document, while the Alkalinity it feeds is found
                ' in the copy.
                Dim oldPHParam = oldXML.Descendants(XName.Get("Parameter", "")).Where(Function(p) p.@name = "HCO3-").FirstOrDefault()
                If oldPHParam IsNot Nothing Then
                    Dim newPHParam = newXML.Descendants(XName.Get("Parameter", "")).Where(Function(p) p.@name = "Alkalinity").FirstOrDefault()
                    ' This shared molecular weight is set for HCO3- before the conversion and
                    ' stays set after this method returns. The species table is built first: no
                    ' water species may have been made yet.
                    WaterSpecs.setupFactorsTable()
                    MolPerLiter.molecular_weight = WaterSpecs.molecular_weight(oldPHParam.@name)
                    ' The HCO3- value is converted to mol per liter from the unit chosen by its
                    ' unitIndex, and the larger of that and the current alkalinity is kept: a
                    ' converted 0.002 against an alkalinity of 0.001 writes 0.002.
                    newPHParam.@currentValue =
                                                Math.Max(Unit.MOL_PER_LITER.convertFrom(Double.Parse(oldPHParam.@currentValue),
                                                                                        Unit.water_spec_concentration(Integer.Parse(oldPHParam.@unitIndex)),
                                                                                        False),
                                                                                        Double.Parse(newPHParam.@currentValue)
                                                                                      )
                End If
            End If
        End If

        'Rename the flow model according to its class
        Dim flowModel As XElement = newXML.Descendants(XName.Get("Model", "")) _
            .Where(Function(p) p.@name = "FlowModel").FirstOrDefault()

        ' Only the model still named FlowModel is renamed, by its class; a class outside this list
        ' keeps the name FlowModel. Both oil-water classes receive the same display name.
        If flowModel IsNot Nothing Then
            If flowModel.@className = "edu.obrelia.zalbemex.multicorp.flow.SinglePhaseFlow" Then
                flowModel.@name = "SinglePhaseFlow"
                flowModel.@displayName = "Water Flow"
            ElseIf flowModel.@className = "edu.obrelia.zalbemex.multicorp.flow.GasLiquidFlow" Then
                flowModel.@name = "GasLiquidFlow"
                flowModel.@displayName = "Gas-Water Flow"
            ElseIf flowModel.@className = "edu.obrelia.zalbemex.multicorp.flow.LiquidLiquidFlow" Then
                flowModel.@name = "LiquidLiquidFlow"
                flowModel.@displayName = "Oil-Water Flow"
            ElseIf flowModel.@className = "edu.obrelia.zalbemex.multicorp.flow.OilWaterWWFlow" Then
                flowModel.@name = "OilWaterWWFlow"
                flowModel.@displayName = "Oil-Water Flow"
            ElseIf flowModel.@className = "edu.obrelia.zalbemex.multicorp.flow.ThreePhaseFlow" Then
                flowModel.@name = "ThreePhaseFlow"
                flowModel.@displayName = "Oil-Gas-Water Flow"
            End If
        End If

        Dim corrosionModel As XElement = newXML.Descendants(XName.Get("Model", "")) _
            .Where(Function(p) p.@name = NameList.MODEL_NAME_CORROSION_MODEL).FirstOrDefault()

        ' The model found under NameList.MODEL_NAME_CORROSION_MODEL gets the name and display name
        ' that match its class; other classes keep theirs.
        If corrosionModel IsNot Nothing Then
            If corrosionModel.@className = "edu.obrelia.zalbemex.multicorp.corrosion.point.MultiCorpModel" Then
                corrosionModel.@name = NameList.MODEL_NAME_MULTICORP
                corrosionModel.@displayName = NameList.MODEL_NAME_MULTICORP_DISP
            ElseIf corrosionModel.@className = "edu.obrelia.zalbemex.multicorp.corrosion.multiplex.BatchModel" Then
                corrosionModel.@name = NameList.MODEL_NAME_PARAMETRIC_MODEL
                corrosionModel.@displayName = NameList.DISPLAY_NAME_PARAMETRIC_MODEL
            ElseIf corrosionModel.@className = "edu.obrelia.zalbemex.multicorp.corrosion.multiplex.LineModel" Then
                corrosionModel.@name = NameList.MODEL_NAME_LINE_MODEL
                corrosionModel.@displayName = NameList.MODEL_NAME_LINE_MODEL_DISP
            End If
        End If


    End Sub

    ''' <summary>
    ''' Changes a Corrosion Type selection of 0 to 1 and leaves any other selection unchanged.
    ''' </summary>
    Private Sub convertfile_5_5_000(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        Dim parameter As XElement = newXML.Descendants(XName.Get("Parameter", "")) _
        .Where(Function(ct) ct.@name = "Corrosion Type").FirstOrDefault()

        If parameter IsNot Nothing Then
            If Integer.Parse(parameter.@currentSelection) = 0 Then
                parameter.@currentSelection =
                 Integer.Parse(parameter.@currentSelection) + 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Raises the Run Multiflash selection by one whatever its value, so 0 becomes 1 and 1 becomes
    ''' 2; a missing currentSelection makes Integer.Parse throw.
    ''' </summary>
    Private Sub convertfile_5_5_001(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        Dim parameter As XElement = newXML.Descendants(XName.Get("Parameter", "")) _
        .Where(Function(ct) ct.@name = "Run Multiflash").FirstOrDefault()
        If parameter IsNot Nothing Then
            parameter.@currentSelection =
             Integer.Parse(parameter.@currentSelection) + 1
        End If

    End Sub

    ''' <summary>
    ''' Renames the first model named NameList.MODEL_NAME_COMPOSITION to
    ''' NameList.MODEL_NAME_FREE_COMPOSITION; a file without it is left unchanged.
    ''' </summary>
    Private Sub convertfile_5_5_003(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        Dim corrosionModel As XElement = newXML.Descendants(XName.Get("Model", "")) _
            .Where(Function(m) m.@name = NameList.MODEL_NAME_COMPOSITION).FirstOrDefault()

        If corrosionModel IsNot Nothing Then
            corrosionModel.@name = NameList.MODEL_NAME_FREE_COMPOSITION
        End If

    End Sub

    ''' <summary>
    ''' Applies the same Corrosion Type change as convertfile_5_5_000, then gives the first model
    ''' displayed as Parametric Model the ParametricModel class and name.
    ''' </summary>
    Private Sub convertfile_5_6_000(ByVal oldXML As XDocument, ByVal newXML As XDocument)

        Dim parameter As XElement = newXML.Descendants(XName.Get("Parameter", "")) _
        .Where(Function(ct) ct.@name = "Corrosion Type").FirstOrDefault()

        If parameter IsNot Nothing Then
            If Integer.Parse(parameter.@currentSelection) = 0 Then
                parameter.@currentSelection =
                 Integer.Parse(parameter.@currentSelection) + 1
            End If
        End If

        ' The model is matched by display name, so it is found whatever class it held before.
        Dim corrosionModel As XElement = newXML.Descendants(XName.Get("Model", "")) _
            .Where(Function(ct) ct.@displayName = "Parametric Model").FirstOrDefault()

        If corrosionModel IsNot Nothing Then
            corrosionModel.@className = "edu.obrelia.zalbemex.multicorp.corrosion.multiplex.ParametricModel"
            corrosionModel.@name = "ParametricModel"
        End If

    End Sub

    ''' <summary>
    ''' Returns the first Parameter with the given name at any depth below ps, or Nothing when none
    ''' matches; convertfile_5_1_204 calls Remove on the result directly, so the parameter must
    ''' exist there.
    ''' </summary>
    Public Function getParameter(ByVal ps As XElement, ByVal name As String) As XElement
        Return ps.Descendants(XName.Get("Parameter", "")) _
            .Where(Function(p) p.@name = name).FirstOrDefault()
    End Function

End Class

End Namespace
