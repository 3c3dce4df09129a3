' Holds single-point loop results that are supplied in memory rather than read from a file, and
' writes them to an Excel worksheet. writeInExcel reads the lists stored by setData and
' setSpecies. It lays out a label row, a Bulk/Scale/Surface row and a units row, then writes one
' row per loop. The columns are time, corrosion rate, three pH values, three porosity values, then
' three concentrations per species.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.util.units

Namespace postprocessing
    ''' <summary>
    ''' Single Point Model result : the results of the CorrosionModel-SinglePoint which can be fed back into classic model.
    ''' </summary>
    Public Class FreePostProcessingResult
        Inherits SinglePointModelResult

        Public Sub New()
            mCorrosionResultName = NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT
        End Sub

        Public Sub New(ByVal cc As AbstractCase)
            MyBase.New(cc)
            mCorrosionResultName = NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT
        End Sub

        'for each input file, different sim type will call different doLoadData function
        Public Overrides Sub doLoadData(ByVal newPath As String)
        End Sub

        ''' <summary>
        ''' Stores the loop list that writeInExcel iterates; an empty or missing list makes
        ''' writeInExcel write nothing.
        ''' </summary>
        Public Sub setData(ByVal data As List(Of LoopResult))
            dataOfLoops = data
        End Sub

        Public Sub setSpecies(ByVal species() As String)
            speciesNames = species
        End Sub

        ''' <summary>
        ''' Holds the row and column for the layout; it is returned unchanged when there is no data.
        ''' </summary>
        Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
            Dim rowColArr() As Integer = {row, column}
            If (dataOfLoops Is Nothing) OrElse (dataOfLoops.Count = 0) Then
                Return rowColArr
            End If

            'construct heading row parameter section
            sheet.Cells(rowColArr(0), rowColArr(1)) = NameList.SIMU_TIME
            sheet.Cells(rowColArr(0), rowColArr(1) + 1) = NameList.CORROSION_RATE

            ' pH takes three columns, column+2 to column+4, and its label sits in the middle one.
            ' The merged addresses C1:E1 and F1:H1 are fixed, so they line up with the pH and
            ' porosity columns only when row and column are both 1 (pH in C to E, porosity in F to
            ' H).
            sheet.Cells(rowColArr(0), rowColArr(1) + 3) = NameList.PH
            sheet.Range("C1:E1").Merge()

            sheet.Range("C1:E1").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

            sheet.Cells(rowColArr(0), rowColArr(1) + 6) = NameList.POROSITY
            sheet.Range("F1:H1").Merge()
            sheet.Range("F1:H1").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

            Dim i As Integer
            For i = 0 To (speciesNames.Count - 1)
                sheet.Cells(rowColArr(0), rowColArr(1) + 9 + 3 * i) = speciesNames(i)
                sheet.Range(sheet.Cells(rowColArr(0), rowColArr(1) + 8 + 3 * i), sheet.Cells(rowColArr(0), rowColArr(1) + 10 + 3 * i)).Merge()
                sheet.Range(sheet.Cells(rowColArr(0), rowColArr(1) + 8 + 3 * i), sheet.Cells(rowColArr(0), rowColArr(1) + 10 + 3 * i)).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
            Next

            sheet.Range("A1:BS1").Style = "Heading 3"
            rowColArr(0) += 1
            ' Runs once for pH, once for porosity and once per species: index 0 labels column+2 to
            ' column+4, index 1 labels column+5 to column+7, and index k+2 labels the k-th species
            ' block.
            For i = 0 To (2 + speciesNames.Count - 1)
                sheet.Cells(rowColArr(0), rowColArr(1) + 2 + 3 * i) = "Bulk"
                sheet.Cells(rowColArr(0), rowColArr(1) + 3 + 3 * i) = "Scale"
                sheet.Cells(rowColArr(0), rowColArr(1) + 4 + 3 * i) = "Surface"
            Next

            'write in the unit of each parameter in a new row
            rowColArr(0) += 1
            ' Only time and corrosion rate get a unit; the pH, porosity and concentration columns
            ' stay blank in this row.
            sheet.Cells(rowColArr(0), rowColArr(1)) = Unit.MINUTE.getName
            sheet.Cells(rowColArr(0), rowColArr(1) + 1) = Unit.MM_PER_YEAR.getName

            sheet.Range("A2:BS2").Style = "Heading 4"
            'write in all result to excel
            For ix As Int32 = 0 To dataOfLoops.Count - 1
                ' Data starts on the row after the units. With a start row of 1, labels are in row
                ' 1, sublabels in row 2, units in row 3 and the first loop in row 4.
                With dataOfLoops(ix)
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1)) = .Simulation_Time
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 1) = .Corrosion_Rate
                    ' Positions 0, 1 and 2 of PHValue, Porosity and each species concentration
                    ' fill the Bulk, Scale and Surface columns written above.
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 2) = .PHValue(0)
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 3) = .PHValue(1)
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 4) = .PHValue(2)
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 5) = .Porosity(0)
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 6) = .Porosity(1)
                    sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 7) = .Porosity(2)

                    Dim x As Int32
                    For x = 0 To speciesNames.Count - 1
                        sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 8 + 3 * x) = .Species_Concentration(x)(0)
                        sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 9 + 3 * x) = .Species_Concentration(x)(1)
                        sheet.Cells(rowColArr(0) + ix + 1, rowColArr(1) + 10 + 3 * x) = .Species_Concentration(x)(2)
                    Next
                End With
            Next
            sheet.Range("A1:F1").EntireColumn.AutoFit()
            ' The returned row is the units row, not the row after the last data row; for a start
            ' row of 1 it is 3, and the column is unchanged.
            Return rowColArr
        End Function

        Public Overrides Function getDescId() As String
            Return NameList.FREECORP_MODEL_RESULT_DESC
        End Function

    End Class
End Namespace
