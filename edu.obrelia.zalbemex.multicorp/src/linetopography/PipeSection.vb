' Models one straight section of a pipeline as a parameter row. calculating finds the section's
' position in the pipeline and chains its start point to the previous section's end point, or to
' the origin for the first section, so sections must be calculated from first to last. It then
' derives the step length and fills either the end point or the length and inclination, depending
' on the input type that setInputsAndOutputs also uses to mark inputs and outputs. A step cursor
' lets a caller walk the section in equal steps and read interpolated coordinates and distance.
' Further helpers give burial depth, insulation-based thickness and conduction terms, an
' environment coefficient and a friction factor, and manage insulation layers with listener
' notification.
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.units

Namespace linetopography
<Serializable()> Public Class PipeSection
    Inherits ParamRow
    ''' <summary>
    ''' The display name is also stored as the model name, which calculating uses to find this
    ''' section among the pipeline's sections and getXMLId returns for most document types.
    ''' </summary>
    Public Sub New(ByRef parent As AbstractModel, ByVal displayName As String)
        MyBase.New(parent, displayName)

        mParent = parent
        mTemplateName = NameList.MODEL_TYPE_PIPESECTION
        mModelName = displayName

        ShowInTable = ShowInTableOptions.BOTH_TABLES
        mParamHashTable = New Hashtable

    End Sub

    Public Overrides Sub calculating()
        Dim pl As PipeLine = CType(DataController.getCorrosionCase().getModel(NameList.MODEL_TYPE_PIPELINE), PipeLine)
        Dim plls As ParamGroup() = pl.getAllSections
        ' Both start at -1 and pos is incremented before the comparison, so the first section gets
        ' index 0 and index stays -1 when no name matches; with duplicate names the first match
        ' wins.
        Dim index As Integer = -1
        Dim pos As Integer = -1
        ' Each element of the returned ParamGroup array is cast to PipeSection by the loop, so an
        ' element of another type raises an InvalidCastException.
        For Each ss As PipeSection In plls
            pos = pos + 1

            If ss.DisplayName.Equals(DisplayName) Then
                index = pos
                Exit For
            End If

        Next

        If index = -1 Then
            Throw New MulticorpException("Line section " & DisplayName & " not found for calculation!")
        End If

        ' The first section starts at (0,0); every later one copies the previous section's end
        ' point, which is only correct if that section was calculated before this one.
        If index = 0 Then
            pl.getSection(index).getParameter("Start Point", NameList.START_X_PARAMETER).setValue(0, True, True)
            pl.getSection(index).getParameter("Start Point", NameList.START_Y_PARAMETER).setValue(0, True, True)
        Else
            pl.getSection(index).getParameter("Start Point", NameList.START_X_PARAMETER).setValue(pl.getSection(index - 1).getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue, True, True)
            pl.getSection(index).getParameter("Start Point", NameList.START_Y_PARAMETER).setValue(pl.getSection(index - 1).getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue, True, True)
        End If

        ' This runs before the mode-specific update, so in end-point mode it divides the section
        ' length stored before calculateLenAndIncl rewrites it.
        calculateStepLength()

        If getParameter(NameList.SECTION_INPUT_TYPE).getStringValue.Equals(NameList.LENGTH_AND_INCLINATION) Then
            calculateEndPoint()
        Else
            calculateLenAndIncl()
        End If

        ' The roughness check runs after the geometry is written, so a failure leaves the new
        ' coordinates in place but never reaches setCalcDone; for example, a diameter of 0.4
        ' allows roughness up to 0.1.
        If getParameter(NameList.PIPE_ROUGHNESS).getDoubleValue > getParameter(NameList.SECTION_DIAMETER).getDoubleValue / 4 Then
            Throw New OutOfHardLimitsException("Section Roughness cannot be more than one fourth of section Diameter")
        End If

        setCalcDone()

    End Sub

    ''' <summary>
    ''' Divides section length by step count; if STEP_LENGTH rejects the result with
    ''' OutOfHardLimitsException, the step count is raised to the smallest count within the upper
    ''' limit and the division is retried by recursion.
    ''' </summary>
    Private Sub calculateStepLength()
        Dim value As Double = getParameter(NameList.SECTION_LENGTH).getDoubleValue / getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue


        Try
            getParameter(NameList.STEP_LENGTH).setValue(value, True, True)
        Catch oex As OutOfHardLimitsException
            getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(getMinStepPossible, True, True)
            calculateStepLength()
        End Try


    End Sub

    ''' <summary>
    ''' Smallest whole step count keeping each step at or under the hard upper limit; for example,
    ''' length 1000 with limit 30 gives ceil(33.3) = 34 steps of about 29.4.
    ''' </summary>
    Private Function getMinStepPossible() As Integer
        Dim tempL As Double = getParameter(NameList.SECTION_LENGTH).getDoubleValue
        Dim tempStep As Double = CType(getParameter(NameList.STEP_LENGTH), Parameter).getHardUpperLimit
        Return CInt(Math.Ceiling(tempL / tempStep))
    End Function

    ''' <summary>
    ''' The two modes are mirror images: whichever pair the user enters, the other pair becomes
    ''' output. Start coordinates always come from the chaining in calculating, so they are flagged
    ''' as results.
    ''' </summary>
    Public Overrides Sub setInputsAndOutputs()
        If getParameter(NameList.SECTION_INPUT_TYPE).getStringValue.Equals(NameList.LENGTH_AND_INCLINATION) Then
            getParameter(NameList.SECTION_LENGTH).setAsInput()
            getParameter(NameList.SECTION_INCLINATION).setAsInput()
            getParameter(NameList.END_X_PARAMETER).setAsOutput()
            getParameter(NameList.END_Y_PARAMETER).setAsOutput()
        Else
            getParameter(NameList.SECTION_LENGTH).setAsOutput()
            getParameter(NameList.SECTION_INCLINATION).setAsOutput()
            getParameter(NameList.END_X_PARAMETER).setAsInput()
            getParameter(NameList.END_Y_PARAMETER).setAsInput()
        End If

        getParameter(NameList.START_X_PARAMETER).HasResult = True
        getParameter(NameList.START_Y_PARAMETER).HasResult = True

    End Sub

    Protected Overrides Function getTagName() As String
        Return NameList.PARAMETER_ROW
    End Function

    ''' <summary>
    ''' Document type 2 gets the fixed type name; every other type gets this section's own name.
    ''' </summary>
    Public Overrides Function getXMLId(ByVal docType As Integer) As String
        If docType = 2 Then
            Return NameList.MODEL_TYPE_PIPESECTION
        Else
            Return mModelName
        End If
    End Function

    Public Overrides Function getXPathForNode(ByVal docType As Integer, ByVal nodeId As String) As String
        Dim xpath As String = MyBase.getXPathForNode(docType, nodeId)
        Return xpath
    End Function

    ''' <summary>
    ''' Values match the integer of the ENVIRONMENT_TYPE option read in calcKc.
    ''' </summary>
    Public Enum ENV_TYPES As Integer
        SEA = 0
        RIVER
        AIR
    End Enum

    ''' <summary>
    ''' The backing field is an Integer step index, so a fractional value assigned here is converted
    ''' to a whole number.
    ''' </summary>
    Public Property currentPoint As Double
        Set(value As Double)
            mCurrentPoint = value
        End Set
        Get
            Return mCurrentPoint
        End Get
    End Property

    ''' <summary>
    ''' Step index along the section; 0 is the start point and the step count N is the end point.
    ''' </summary>
    Private mCurrentPoint As Integer

    Public Sub init()

    End Sub

    ''' <summary>
    ''' Advances the cursor one step; nothing here stops it from passing the end.
    ''' </summary>
    Public Sub moveToNext()
        mCurrentPoint += 1
    End Sub

    ''' <summary>
    ''' With N steps the points are indices 0 to N, so this turns true only once the cursor reaches
    ''' N+1.
    ''' </summary>
    Public Function isSimulated() As Boolean
        If mCurrentPoint > getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Distance from the start point; calling getStepLength also rewrites the STEP_LENGTH
    ''' parameter.
    ''' </summary>
    Public Function getCurrentLength() As Double
        Return mCurrentPoint * getStepLength()
    End Function

    Public Sub setCalcDone()
        mIsCalculationDone = True
        mState = 2
    End Sub

    ''' <summary>
    ''' Step length here comes from the actual coordinates via calcLength, not the stored
    ''' SECTION_LENGTH, and is written back to STEP_LENGTH. Unlike calculateStepLength, a limit
    ''' exception from setValue is not caught.
    ''' </summary>
    Public Function getStepLength() As Double
        getParameter(NameList.STEP_LENGTH).setValue((calcLength() / getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue), True, True)
        Return calcLength() / getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue
    End Function

    ''' <summary>
    ''' X increment per step; for example, start 0, end 100 and 4 steps give 25.
    ''' </summary>
    Public Function getStepX() As Double
        Dim startX As Double = MyBase.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Dim endX As Double = MyBase.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue
        Return (endX - startX) / getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue
    End Function

    Public Function getStepY() As Double
        Dim startY As Double = MyBase.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Dim endY As Double = MyBase.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue
        Return (endY - startY) / getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue
    End Function
    Public Function getLength() As Double
        Return getParameter(NameList.SECTION_LENGTH).getDoubleValue
    End Function

    Public Function getInclination() As Double
        Return getParameter(NameList.SECTION_INCLINATION).getDoubleValue
    End Function

    ''' <summary>
    ''' Straight-line distance between the start and end points; (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Function calcLength() As Double
        Dim startX As Double = MyBase.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Dim startY As Double = MyBase.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Dim endX As Double = MyBase.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue
        Dim endY As Double = MyBase.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue

        Dim length As Double = Math.Sqrt((endX - startX) ^ 2 + (endY - startY) ^ 2)
        Return length
    End Function

    ''' <summary>
    ''' Axis-aligned cases are handled directly; otherwise Acos gives 0 to 180 degrees, negated when
    ''' the section goes down. The result is then folded into -90..90, so the horizontal direction
    ''' is not kept: (0,0) to (-1,1) gives 135, returned as 45, and (0,0) to (-1,-1) gives -135,
    ''' returned as -45.
    ''' </summary>
    Public Function calcInclination() As Double
        'Returns angle in degrees!!

        Dim startX As Double = MyBase.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Dim startY As Double = MyBase.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Dim endX As Double = MyBase.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue
        Dim endY As Double = MyBase.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue

        Dim inc As Double
        If endY = startY And endX >= startX Then
            inc = 0
        ElseIf endY = startY And endX < startX Then
            inc = 180
        ElseIf endX = startX And endY < startY Then
            inc = -90
        ElseIf endX = startX And endY > startY Then
            inc = 90
        ElseIf startY < endY Then
            inc = Math.Acos((endX - startX) / Math.Sqrt((endX - startX) ^ 2 + (endY - startY) ^ 2)) * 180 / Math.PI
        Else
            inc = -Math.Acos((endX - startX) / Math.Sqrt((endX - startX) ^ 2 + (endY - startY) ^ 2)) * 180 / Math.PI
        End If

        If inc > 90 Then
            Return 180 - inc
        ElseIf inc < -90 Then
            Return -(180 + inc)
        End If

        Return inc

    End Function

    ''' <summary>
    ''' Linear interpolation from the start point; at index N this equals the end X.
    ''' </summary>
    Public Function getCurrentX() As Double
        Dim curX As Double

        Dim startX As Double = MyBase.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        curX = startX + currentPoint * getStepX()

        Return curX
    End Function

    Public Function getCurrentY() As Double
        Dim curY As Double

        Dim startY As Double = MyBase.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        curY = startY + currentPoint * getStepY()

        Return curY
    End Function

    ''' <summary>
    ''' Coordinate-input mode: length and inclination are derived from the two points.
    ''' </summary>
    Public Sub calculateLenAndIncl()
        getParameter(NameList.SECTION_LENGTH).setValue(calcLength(), True, True)
        getParameter(NameList.SECTION_INCLINATION).setValue(calcInclination(), True, True)
    End Sub

    ''' <summary>
    ''' Inclination is read in radians, while the length is used as stored; start (0,0), length 10
    ''' and 30 degrees give an end point of about (8.66, 5).
    ''' </summary>
    Public Sub calculateEndPoint()
        Dim sectionLen As Double = getParameter(NameList.SECTION_LENGTH).getDoubleValue
        Dim sectionIncline As Double = getParameter(NameList.SECTION_INCLINATION).getModelValue(Unit.RADIAN)
        Dim ex As Double = MyBase.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue + sectionLen * Math.Cos(sectionIncline)
        Dim ey As Double = MyBase.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue + sectionLen * Math.Sin(sectionIncline)
        MyBase.getParameter("End Point", NameList.END_X_PARAMETER).setValue(ex, True, True)
        MyBase.getParameter("End Point", NameList.END_Y_PARAMETER).setValue(ey, True, True)
    End Sub

    Public Function getBurialRatio() As Double
        Return getParameter(NameList.BURIAL_RATIO).getDoubleValue
    End Function

    Public Overrides Function getDiameter() As Double
        Return getParameter(NameList.SECTION_DIAMETER).getDoubleValue
    End Function

    Public Function getPipeRoughness() As Double
        Return getParameter(NameList.PIPE_ROUGHNESS).getDoubleValue
    End Function

    Public Overrides Function calculateArea() As Double
        Return getDiameter() ^ 2 * Math.PI / 4
    End Function

    ''' <summary>
    ''' Below a ratio of 1 both branches equal D/2·(1−cos(π·ratio)), because cos(π(1−r)) = −cos(πr);
    ''' ratio 0 gives 0, 0.5 gives D/2, and values near 1 approach D. A ratio of 1 or more returns
    ''' the soil thickness instead.
    ''' </summary>
    Public Function getBurialDepth() As Double
        Dim ratio As Double = getBurialRatio()

        If ratio < 1 Then
            If ratio <= 0.5 Then
                Return getDiameter() / 2 * (1 - Math.Cos(Math.PI * ratio))
            Else
                Return getDiameter() / 2 * (1 + Math.Cos(Math.PI * (1 - ratio)))
            End If
        Else
            Return getParameter(NameList.SOIL_THICKNESS).getDoubleValue()
        End If

    End Function

    ''' <summary>
    ''' Sums every insulation layer thickness, then adds the soil thickness only when the burial
    ''' ratio is exactly 1, and always adds the pipe wall thickness; with no layers only the wall
    ''' and soil terms remain.
    ''' </summary>
    Public Function equivalentThickness() As Double
        Dim ret As Double = 0

        Dim tblInsulationLayers As ParamTable = getParamGroup(NameList.INSULATION)
        For i As Integer = 0 To tblInsulationLayers.getNumberOfRow - 1
            ret += tblInsulationLayers.getColumnAt(NameList.INSULATION_THICKNESS, i)
        Next

        If getBurialRatio() = 1 Then
            ret += getParameter(NameList.SOIL_THICKNESS).getDoubleValue
        End If

        ret += getParameter(NameList.PIPE_THICKNESS).getDoubleValue

        Return ret
    End Function

    ''' <summary>
    ''' SEA and RIVER return a constant. AIR is linear in the outside temperature in kelvin, so
    ''' 293.15 K gives about 0.0450; any other option value throws.
    ''' </summary>
    Public Function calcKc() As Double

        Dim envType As OptionParameter = getParameter(NameList.ENVIRONMENT_TYPE)
        Dim envTypeValue As Integer = envType.getIntegerValue

        Select Case envTypeValue
            Case ENV_TYPES.SEA, ENV_TYPES.RIVER
                Return 0.58
            Case ENV_TYPES.AIR
                Dim tempOutside As Parameter = getParameter(NameList.OUTSIDE_TEMPERATURE)
                Return 0.7 * 0.0001 * tempOutside.getModelValue(Unit.KELVIN) + 0.0245
            Case Else
                Throw New Exception("Incorrect value for Environment Type")

        End Select

    End Function

    ''' <summary>
    ''' Sum of thickness divided by conductivity over the insulation layers, plus the soil term when
    ''' the burial ratio is exactly 1; the pipe wall is not included, unlike in equivalentThickness.
    ''' A layer of 0.05 with conductivity 0.04 adds 1.25.
    ''' </summary>
    Public Function temperatureCondTerm() As Double
        Dim ret As Double = 0

        Dim tblInsulationLayers As ParamTable = getParamGroup(NameList.INSULATION)
        For i As Integer = 0 To tblInsulationLayers.getNumberOfRow - 1
            ret += tblInsulationLayers.getColumnAt(NameList.INSULATION_THICKNESS, i) / tblInsulationLayers.getColumnAt(NameList.INSULATION_CONDUCTIVITY, i)
        Next

        If getParameter(NameList.BURIAL_RATIO).getDoubleValue = 1 Then
            ret += getParameter(NameList.SOIL_THICKNESS).getDoubleValue / getParameter(NameList.SOIL_CONDUCTIVITY).getDoubleValue
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Starts with the laminar value 16/Re. Above Re 2000 a turbulent value is computed, using an
    ''' explicit roughness formula when eps &gt; 0 and 0.046·Re^-0.2 when smooth. Between 2000 and
    ''' 2500 the larger of the two is kept; from 2500 on only the turbulent value is used. For
    ''' example, Re 1000 gives 0.016, and Re 10000 when smooth gives about 0.0073.
    ''' </summary>
    Public Function calcFrictionFactor(ByVal Re As Double, ByVal eps As Double) As Double

        Dim ide As Double
        Dim di As Double = getDiameter()

        ide = 16 / Re

        If Re > 2000 Then

            Dim tide As Double
            If eps > 0 Then
                tide = (-2 * Math.Log10(eps / di / 3.7 - 4.518 / Re * Math.Log10((eps / di / 3.7) ^ 1.11 + 6.9 / Re))) ^ -2 / 4
            Else
                tide = 0.046 / Re ^ 0.2
            End If


            If Re < 2500 Then
                ide = Math.Max(ide, tide)

            Else
                ide = tide
            End If


        End If

        Return ide


    End Function

    Public Sub addInsulationLayer()
        Try
            ' The name comes from the current row count, so a table with 2 rows gets "Layer2";
            ' because removal only deletes the last row, the count keeps pace with the rows.
            Dim layerId As String = "Layer" & CType(getParamGroup(NameList.INSULATION), ParamTable).getNumberOfRow()
            CType(getParamGroup(NameList.INSULATION), ParamTable).addNewRow(layerId)

            ' After a successful add: mark modified, log, notify insulation listeners, then reset
            ' the model. Any exception is logged and swallowed, so the caller gets no error and
            ' the later steps are skipped.
            setModified(True)

            Trace.WriteLine("Pipe insulation layer was added.", TraceEventType.Information.ToString)
            notifyListenerOnInsulationLayerAdded()
            resetModel()
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to add a new insulation layer!", TraceEventType.Error.ToString)
            Return
        End Try

    End Sub


    ''' <summary>
    ''' Removes only the last layer, then marks modified, notifies listeners and resets the model;
    ''' as with adding, any exception is logged and swallowed before those steps run.
    ''' </summary>
    Public Sub removeInsulationLayer()
        Try
            CType(getParamGroup(NameList.INSULATION), ParamTable).deleteLastRow()

            setModified(True)
            Trace.WriteLine("Pipe insulation layer was removed.", TraceEventType.Information.ToString)
            notifyListenerOnInsulationLayerDeleted()
            resetModel()
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to remove an insulation layer!", TraceEventType.Error.ToString)
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing when no listener list exists and skips listeners that are not
    ''' InsulationLayerListener.
    ''' </summary>
    Public Sub notifyListenerOnInsulationLayerAdded()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each listener As IListener In mModelListener
            If TypeOf listener Is InsulationLayerListener Then
                Dim modelListener As InsulationLayerListener = listener
                modelListener.onInsulationLayerAdded()
            End If
        Next
    End Sub

    Public Sub notifyListenerOnInsulationLayerDeleted()
        If mModelListener Is Nothing Then
            Return
        End If

        For Each listener As IListener In mModelListener
            If TypeOf listener Is InsulationLayerListener Then
                Dim modelListener As InsulationLayerListener = listener
                modelListener.onInsulationLayerDeleted()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the parent and the model name are passed to the new section; other parameter values are
    ''' not handed over here.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New PipeSection(parent, mModelName)
    End Function

End Class
End Namespace
