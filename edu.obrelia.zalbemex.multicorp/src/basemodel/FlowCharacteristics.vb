' Provides the shared base for flow-regime calculations. Each instance pairs a FlowModel with a
' PipeSection, and subclasses implement calculate and override the getters for the quantities
' their regime yields. Getters that are not overridden return NaN, calcWettingFactor returns π and
' getFunctionValue returns 0. A caller reads results through these getters and can treat NaN as
' "not provided".
Imports edu.obrelia.zalbemex.multicorp.mathmodel
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.modeling.exception

Namespace basemodel
    ''' <summary>
    ''' <b>File Name: </b>FlowCharacteristics.vb<br></br>
    ''' <b>Description: </b>Base class for liquid flow characteristics calculations.<br></br>
    ''' </summary>
    <System.Serializable()>
    Public MustInherit Class FlowCharacteristics
        Implements Solvable

        ''' <summary>
        ''' Flow model associated with this flow characteristics calculation.
        ''' </summary>
        Protected mFlowModel As FlowModel
        ''' <summary>
        ''' Both references are stored as given, not copied, and setPipeSection can point the same
        ''' instance at another section.
        ''' </summary>
        Protected mPipeSection As PipeSection

        ''' <summary>
        ''' The base getters return NaN, so a subclass overrides those whose values its calculate
        ''' produces.
        ''' </summary>
        Public MustOverride Sub calculate()

        ''' <summary>
        ''' ByRef here does not change what is stored: the object references are kept, and the
        ''' caller's variables are never reassigned.
        ''' </summary>
        Public Sub New(ByRef flow As FlowModel, ByRef section As PipeSection)
            mFlowModel = flow
            mPipeSection = section
        End Sub
        Public Property flowModel() As FlowModel
            Get
                Return mFlowModel
            End Get
            Set(ByVal Value As FlowModel)
                mFlowModel = Value
            End Set
        End Property
        Public Sub setPipeSection(ByRef section As PipeSection)
            mPipeSection = section
        End Sub
        ''' <summary>
        ''' Every getter like this one returns NaN until overridden. Callers can use Double.IsNaN to
        ''' tell an unsupported quantity from a computed zero, while NaN fed into arithmetic spreads
        ''' without any error.
        ''' </summary>
        Public Overridable Function getLiquidLayerThickness() As Double
            Return Double.NaN

        End Function
        Public Overridable Function getWaterAndOilLayerThickness() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getTotalPressureDrop() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getLiquidHoldUp() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getWallLiquidShearStress() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getInSituLiquidVelocity() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getInSituLiquidLayerVelocity() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getInSituGasVelocity() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getEntrainmentFraction() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getSlugFrequency() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getHydraulicLiqDiameter() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getInSituLiquidFilmVelocity() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getLiquidFilmThickness() As Double
            Return Double.NaN
        End Function
        ''' <summary>
        ''' Unlike the other getters, this writes a trace naming the current flow pattern before
        ''' returning NaN. It reads mFlowModel, so a Nothing flow model throws here.
        ''' </summary>
        Public Overridable Function heatLoss() As Double
            System.Diagnostics.Trace.Write("Need to implement  function heatLoss for flow regime " & Me.mFlowModel.getParameter(NameList.FLOW_PATTERN).getStringValue)
            Return Double.NaN
        End Function


        ''' <summary>
        ''' The default is π rather than NaN, so callers get a finite factor even from subclasses
        ''' that do not override it.
        ''' </summary>
        Public Overridable Function calcWettingFactor() As Double
            Return System.Math.PI
        End Function
        Public Overridable Function getRelativeSlugLength() As Double
            Return Double.NaN
        End Function
        Public Overridable Function getSlugCylinderVelocity() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getLiquidLayerThicknessK() As Double
            Return Double.NaN
        End Function


        Public Overridable Function getLiquidLayerAreaK() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getLiquidHoldUpSlug() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getLiquidLayerPerimeter() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getWallLiquidShearStressFilm() As Double
            Return Double.NaN
        End Function


        Public Overridable Function getInterfacialShearStress() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getInterfacialPerimeter() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getLiquidFilmArea() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getWallLiquidShearStressSlugFront() As Double
            Return Double.NaN
        End Function

        Public Overridable Function getInSituLiquidVelocitySlugFront() As Double
            Return Double.NaN
        End Function

        ''' <summary>
        ''' The body has no Return, so the base gives Double's default of 0 for any x, p and
        ''' inputName.
        ''' </summary>
        Public Overridable Function getFunctionValue(ByVal x As Double, ByVal p() As Double, ByVal inputName As String) As Double Implements Solvable.getFunctionValue
        End Function

    End Class
End Namespace
