Imports System.Drawing
Imports System.IO
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.plot

Namespace point
    ''' <summary>
    ''' The plainest LocalizedCorrosionListener: it paints the cells of the pitting simulation into an
    ''' image of the model's animation size and records the pitting ratio over time. Registering it
    ''' lets the localized model run; write saves the image (BMP) and the ratios (CSV).
    ''' </summary>
    Public Class LocalizedCorrosionRecorder
        Implements LocalizedCorrosionListener

        Private ReadOnly _image As Bitmap
        Private ReadOnly _ratios As New List(Of Double())

        Public Sub New(ByVal model As LocalizedCorrosionModel)
            _image = New Bitmap(CInt(model.DefaultAnimationWidth), CInt(model.DefaultAnimationHeight))
            RefreshAnimation()
            model.registerListener(Me)
        End Sub

        ''' <summary>
        ''' (time, pitting ratio) pairs in the order the model reported them.
        ''' </summary>
        Public ReadOnly Property PittingRatios As List(Of Double())
            Get
                Return _ratios
            End Get
        End Property

        Public Sub Draw(ByVal brushColor As Integer, ByVal r As XRectangle2D) Implements LocalizedCorrosionListener.Draw
            SyncLock _image
                Using g As Graphics = Graphics.FromImage(_image), b As New SolidBrush(Color.FromArgb(brushColor))
                    g.FillRectangle(b, r.X, r.Y, r.Width, r.Height)
                End Using
            End SyncLock
        End Sub

        Public Sub DrawString(ByVal s As String, ByVal p As Point2D, Optional ByVal fontName As String = Nothing, Optional ByVal brushColor As Integer = 0) Implements LocalizedCorrosionListener.DrawString
            SyncLock _image
                Using g As Graphics = Graphics.FromImage(_image), f As New Font(If(fontName, FontFamily.GenericSansSerif.Name), 12),
                      b As New SolidBrush(Color.FromArgb(255, Color.FromArgb(brushColor)))
                    g.DrawString(s, f, b, CSng(p.getX()), CSng(p.getY()))
                End Using
            End SyncLock
        End Sub

        Public Sub UpdatePlot(ByVal pr As Double, ByVal t As Double) Implements LocalizedCorrosionListener.UpdatePlot
            _ratios.Add({t, pr})
        End Sub

        Public Function getAnimationHeight() As Integer Implements LocalizedCorrosionListener.getAnimationHeight
            Return _image.Height
        End Function

        Public Function getAnimationWidth() As Integer Implements LocalizedCorrosionListener.getAnimationWidth
            Return _image.Width
        End Function

        ''' <summary>
        ''' The intact steel specimen: a gray image.
        ''' </summary>
        Public Sub RefreshAnimation() Implements LocalizedCorrosionListener.RefreshAnimation
            SyncLock _image
                Using g As Graphics = Graphics.FromImage(_image)
                    g.Clear(Color.Gray)
                End Using
            End SyncLock
        End Sub

        Public Sub clearChart() Implements LocalizedCorrosionListener.clearChart
            _ratios.Clear()
        End Sub

        ''' <summary>
        ''' Saves the image as BMP and the ratios as "Time,Pitting Ratio" lines (invariant numbers).
        ''' </summary>
        Public Sub write(ByVal imagePath As String, ByVal ratioPath As String)
            SyncLock _image
                _image.Save(imagePath, Imaging.ImageFormat.Bmp)
            End SyncLock
            Dim lines As New List(Of String) From {"Time,Pitting Ratio"}
            For Each tr As Double() In _ratios
                lines.Add(tr(0).ToString(Globalization.CultureInfo.InvariantCulture) & "," & tr(1).ToString(Globalization.CultureInfo.InvariantCulture))
            Next
            File.WriteAllLines(ratioPath, lines)
        End Sub

    End Class
End Namespace
