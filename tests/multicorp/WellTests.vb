Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.linetopography

Namespace multicorp
    ''' <summary>
    ''' The DataController collection runs this class one after another with the other classes that
    ''' build cases through ModelingSetup, not in parallel with them.
    ''' </summary>
    <Collection("DataController")>
    Public Class WellTests

        <Fact>
        Public Sub WellImportsSurveyAndDiscretisesWithTubularsValvesAndProfiles()
            Dim well As Well = ModelingSetup.newWellCase().getModel(NameList.MODEL_TYPE_WELL)
            ' PauseAutoCalc stays True while the survey, tubulars, P/T points, valve and layers
            ' are set, and goes back to False just before the points table is generated.
            well.PauseAutoCalc = True

            ' A survey in feet and degrees: vertical to 1000 ft, then building to 30°.
            Dim csv As String = Path.GetTempFileName()
            ' In metres, 10000 ft is 3048 m; the import converts the depths from the given unit
            ' into MEASURED_DEPTH.
            File.WriteAllLines(csv, {"EOPTD,EOPINC", "0,0", "1000,0", "5000,30", "10000,30"})
            well.importDeviationSurvey(csv, "EOPTD", "ft", "EOPINC", "deg")
            Assert.Equal(4, well.DeviationSurvey.Rows.Count)
            Assert.Equal(10000 * 0.3048, CDbl(well.DeviationSurvey.Rows(3)(NameList.MEASURED_DEPTH)), 6)
            ' The imported survey gives the trajectory its depths and inclinations.
            Assert.False(IsDBNull(well.DeviationSurvey.Rows(3)(NameList.TRUE_VERTICAL_DEPTH)))
            Dim importedTvd As Double = well.ModelWellTrajectory(NameList.TRUE_VERTICAL_DEPTH).Last()
            Assert.Equal(30.0, well.ModelWellTrajectory(NameList.INCLINATION).Last(), 6)

            ' The same survey given as arrays computes the trajectory.
            Dim md As Double() = {0, 304.8, 1524, 3048}
            well.createDeviationSurvey(md, {0, 0, 30, 30})
            Assert.True(well.checkDevSurveyValidity().Item1, well.checkDevSurveyValidity().Item2)
            Dim tvd As Double() = well.ModelWellTrajectory(NameList.TRUE_VERTICAL_DEPTH)
            ' The well is vertical to 304.8 m and then inclined, so its TVD must come out below
            ' its 3048 m measured depth.
            Assert.True(tvd.Last() < 3048 AndAlso tvd.Last() > 2600, "TVD " & tvd.Last())
            Assert.Equal(tvd.Last(), importedTvd, 6)

            well.clearTubings()
            well.clearCasings()
            well.addTubing(0, 3048, 0.0889, 0.076)
            well.addCasing(0, 3048, 0.1778, 0.1594)
            Assert.True(well.checkTubularValidity().Item1, well.checkTubularValidity().Item2)

            well.clearPressurePoints()
            ' Pressure at 1524 m lies between the two points: 10 + (200 − 10) × 1524/3048 = 105,
            ' which the calcPressure check below expects.
            well.addPressurePoint(0, 10)
            well.addPressurePoint(3048, 200)
            well.clearTemperaturePoints()
            well.addTemperaturePoint(0, 30)
            well.addTemperaturePoint(3048, 80, "MD")
            Assert.True(well.checkTemperaturePressureValidity().Item1, well.checkTemperaturePressureValidity().Item2)
            Assert.Equal(105.0, well.calcPressure(1524), 6)

            well.getParameter(NameList.ARTIFICIAL_LIFT_METHOD).setValue(CInt(Well.ArtificialLift.GasLift))
            well.addGasLiftValve(1000.5, 1.0)

            well.clearDiscretization()
            ' With the gas-lift valve at 1000.5, the 0–3048 layer of 11 gives the 12 rows checked
            ' below, and one row sits at the valve's depth.
            well.addDiscretizationLayer(0, 3048, 11, False)
            well.PauseAutoCalc = False
            well.generatePointsTable()

            Assert.True(well.checkWellDiscretization().Item1, well.checkWellDiscretization().Item2)
            Dim tbl As DataTable = well.PointsTable
            Assert.Equal(12, tbl.Rows.Count)
            Dim depths As Double() = tbl.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r(NameList.MEASURED_DEPTH))).ToArray()
            Assert.Contains(1000.5, depths)
            Dim last As DataRow = tbl.Rows(tbl.Rows.Count - 1)
            ' The last row is the bottom of the well, so it takes the 80 and 200 set at 3048.
            Assert.Equal(80.0, CDbl(last(NameList.TEMPERATURE)), 3)
            Assert.Equal(200.0, CDbl(last(NameList.TOTAL_PRESSURE)), 3)
            Assert.True(well.isGeometryValid())

            ' A layer of one point puts that point at its start depth.
            well.addDiscretizationLayer(2000, 2000, 1, False)
            Assert.Contains(2000.0, well.PointsTable.Rows.Cast(Of DataRow)().Select(Function(r) CDbl(r(NameList.MEASURED_DEPTH))))

            ' A survey too shallow to use leaves the well no depth.
            well.createDeviationSurvey({0, 10}, {0, 0})
            Assert.False(well.checkDevSurveyValidity().Item1)
            Assert.Equal(0.0, well.MaxDepth)
        End Sub

    End Class
End Namespace
