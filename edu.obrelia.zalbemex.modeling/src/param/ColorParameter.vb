' A string parameter whose modifyContent writes its current value into the "defaultValue"
' attribute of its XML node. It holds a lock on the document while writing, and logs any failure
' through Trace instead of throwing. getValue returns the string form, and writeInExcel writes
' nothing.
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace param
    ''' <summary>
    ''' This class models a parameter whose value is a string
    ''' </summary>
    <Serializable>
    Public Class ColorParameter
        Inherits StringParameter

        Public Sub New(user As AbstractModel, name As String)
            MyBase.New(user, name)
        End Sub
        Public Overrides Sub modifyContent(xDoc As XDocument, xDocType As Integer, xDocPath As String)
            ' Writes from callers that also lock this same document run one at a time.
            SyncLock xDoc
                Try
                    ' A parameter with no XML node leaves the document unchanged, and Exit Sub
                    ' still releases the lock.
                    If mXMLNode Is Nothing Then Exit Sub
                Catch ex As Exception
                    Trace.WriteLine("Error occurs when retrieving parameter '" & Me.ParamName & "'." & vbNewLine & "Details: " & ex.Message & vbNewLine & "StackTrace: " & ex.StackTrace, TraceEventType.Error.ToString)
                End Try
                If mXMLNode IsNot Nothing Then
                    Try
                        ' If the "defaultValue" attribute is missing, the resulting exception is
                        ' caught below and logged.
                        mXMLNode.Attribute("defaultValue").SetValue(mParamValue)
                    Catch ex As Exception
                        Trace.WriteLine("Error occurs when modifying parameter '" & Me.ParamName & "'." & vbNewLine & "Details: " & ex.Message & vbNewLine & "StackTrace: " & ex.StackTrace, TraceEventType.Error.ToString)
                    End Try

                End If
            End SyncLock
        End Sub
		Public Overrides Function getValue() As Object
			Return getStringValue() 'return string value
		End Function
        Public Overrides Sub writeInExcel(sheet As Microsoft.Office.Interop.Excel.Worksheet, row As Integer, column As Integer)
            ' We ignore color parameters in excel
        End Sub

    End Class
End Namespace
