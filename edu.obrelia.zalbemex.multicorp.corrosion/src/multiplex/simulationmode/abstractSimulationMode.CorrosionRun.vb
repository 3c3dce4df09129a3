Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace multiplex.simulationmode

    Partial Friend MustInherit Class AbstractSimulationMode

        ''' <summary>
        ''' Runs the point model on the case as the preliminary models left it for this row. The rate
        ''' goes into the row, into the case's corrosion model (line modes read it there), into the
        ''' parent and into the results tree; each point keeps its own engine output file.
        ''' </summary>
        Protected Overridable Sub runCorrosionModel()
            Dim rate As Double = Double.NaN
            Dim outputName As String = "Point_" & CStr(Me._row(NameList.POINT)) & ".output"
            Me._pointModel.setOutputPath(outputName)

            ' As in the parametric run, a point where corrosion is not possible records 0.
            If Me._pointModel.isCorrosionPossible(True) Then
                If Not Me._pointModel.collectDataForCorrSim() Then
                    Throw New MulticorpException(String.Format(Messages.ERR_FAILED_TO_COLLECT_DATA) & "Simulation is aborted.")
                End If
                Me._pointModel.simulateWithoutState()
                PointModel.getCorrsim().getCorrosionRate(rate)

                Dim pointResult As New SinglePointModelResult(CType(Me._ccase.Clone, AbstractCase))
                pointResult.OutputPath = DataController.getCorrosionCase.fileManager.mtempFolderPath & outputName
                Me._simResult.PointResults.Add(pointResult)
            Else
                rate = 0.0
            End If

            Me._row(NameList.CORROSION_RATE) = rate
            Me._ccase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL).getParameter(NameList.CORROSION_RATE).setValue(rate, True, True, False, False)
            Me._parent.getParameter(NameList.CORROSION_RATE).setValue(rate, True, True, False, False)
            Me._simResult.ParamResultsGroup.getParamResultNodeByParamName(NameList.CORROSION_RATE).addValue(rate)
            Me._parent.notifyListenersCorrPointsTableChanged()
        End Sub

    End Class
End Namespace
