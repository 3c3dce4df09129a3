Imports System.Drawing

Namespace My.Resources
    ''' <summary>
    ''' The plot toolbar's button images: blank 16x16 placeholders.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Each toolbar image is created once, when the module is first used, and every read of a
        ''' property returns that same Bitmap object rather than a fresh copy.
        ''' </summary>
        Friend ReadOnly Property ZoomIn As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property ZoomOut As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property Arrow2Right As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property Arrow2Left As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property Arrow2Down As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property Arrow2Up As Bitmap = New Bitmap(16, 16)
        ''' <summary>
        ''' Because these instances are shared, a caller that disposes of one, or draws onto it,
        ''' changes the image for every other user of that property.
        ''' </summary>
        Friend ReadOnly Property ArrowCW As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property ArrowCCW As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property FullScreen As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property FitHorizontal As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property FitVertical As Bitmap = New Bitmap(16, 16)
        Friend ReadOnly Property Refresh As Bitmap = New Bitmap(16, 16)
    End Module
End Namespace
