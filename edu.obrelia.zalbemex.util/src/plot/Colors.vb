' Shared palette of System.Drawing colors for the plot code. Each color is a read-write Shared
' property, so any caller can reassign one and change it for every later user in the process. The
' first group is built from packed ARGB integers through Color.FromArgb, and the rest copy the
' framework's named colors.
Imports System.Drawing

Namespace plot
Public Class Colors
    ''' <summary>
    ''' Colors built by FromArgb(Int32) carry no known-color name. Color equality also checks that
    ''' identity, so = against a framework named Color is False even when the ARGB values match;
    ''' compare the ToArgb() results instead.
    ''' </summary>
    Public Shared Property Black As Drawing.Color = Color.FromArgb(-16777216)
    Public Shared Property Red As Drawing.Color = Color.FromArgb(-65536)
    Public Shared Property Blue As Drawing.Color = Color.FromArgb(-16776961)
    Public Shared Property Green As Drawing.Color = Color.FromArgb(-16744448)
    Public Shared Property Yellow As Drawing.Color = Color.FromArgb(-256)
    Public Shared Property DarkGreen As Drawing.Color = Color.FromArgb(-16751616)
    Public Shared Property Chocolate As Drawing.Color = Color.FromArgb(-2987746)
    Public Shared Property Crimson As Drawing.Color = Color.FromArgb(-2354116)
    Public Shared Property PaleGreen As Drawing.Color = Color.FromArgb(-6751336)
    Public Shared Property SkyBlue As Drawing.Color = Color.FromArgb(-7876885)
    Public Shared Property Orange As Drawing.Color = Color.FromArgb(-23296)
    Public Shared Property Silver As Drawing.Color = Color.FromArgb(-4144960)
    Public Shared Property MediumPurple As Drawing.Color = Color.FromArgb(-7114533)
    Public Shared Property Cornsilk As Drawing.Color = Color.FromArgb(-1828)
    Public Shared Property Aqua As Drawing.Color = Color.FromArgb(-16711681)
    Public Shared Property Brown As Drawing.Color = Color.FromArgb(-5952982)
    Public Shared Property Pink As Drawing.Color = Color.FromArgb(-16181)
    Public Shared Property Empty As Drawing.Color = Color.FromArgb(0)
    ''' <summary>
    ''' From here each property copies a framework named Color, so it keeps its name and
    ''' IsKnownColor is True, unlike the FromArgb entries above.
    ''' </summary>
    Public Shared Property YellowGreen As Drawing.Color = Color.YellowGreen
    Public Shared Property DarkOrange As Drawing.Color = Color.DarkOrange
    Public Shared Property PaleTurquoise As Drawing.Color = Color.PaleTurquoise
    Public Shared Property DarkSlateGray As Drawing.Color = Color.DarkSlateGray
    Public Shared Property HotPink As Drawing.Color = Color.HotPink
    Public Shared Property Gray As Drawing.Color = Color.Gray
    Public Shared Property DarkGray As Drawing.Color = Color.DarkGray
    Public Shared Property Coral As Drawing.Color = Color.Coral
    Public Shared Property Purple As Drawing.Color = Color.Purple
    Public Shared Property Gold As Drawing.Color = Color.Gold
    Public Shared Property LightSkyBlue As Drawing.Color = Color.LightSkyBlue
    Public Shared Property LightPink As Drawing.Color = Color.LightPink
    Public Shared Property Lime As Drawing.Color = Color.Lime
    Public Shared Property Salmon As Drawing.Color = Color.Salmon
    Public Shared Property Cyan As Drawing.Color = Color.Cyan
    Public Shared Property ForestGreen As Drawing.Color = Color.ForestGreen
End Class
End Namespace
