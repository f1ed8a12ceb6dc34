' Stand-in for the NineRays reporting engine: units, vectors, fills and borders (NineRays.Basics.Drawing).
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace NineRays.Basics.Drawing

    ' A length unit; report lengths are kept in internal units of 1/100 mm.
    Public Class Unit
        Public Shared ReadOnly Millimeter As New Unit("Millimeter", 100)
        Public Shared ReadOnly InternalUnit As New Unit("InternalUnit", 1)
        Friend ReadOnly Name As String, Size As Single

        Private Sub New(name As String, size As Single)
            Me.Name = name : Me.Size = size
        End Sub

        Public Shared Function Convert(value As Single, from As Unit, [to] As Unit) As Single
            Return value * from.Size / [to].Size
        End Function
    End Class

    Public Structure Vector
        Friend X As Single, Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x : Me.Y = y
        End Sub

        Public ReadOnly Property Width As Single
            Get
                Return X
            End Get
        End Property

        Public Function ConvertUnits(from As Unit, [to] As Unit) As Vector
            Return New Vector(Unit.Convert(X, from, [to]), Unit.Convert(Y, from, [to]))
        End Function
    End Structure

    Public MustInherit Class Fill
        Friend MustOverride Function GetBrush(r As RectangleF) As Brush
    End Class

    Public Class SolidFill
        Inherits Fill
        Friend Color As Color
        Private Sub New() : End Sub
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
        Friend Overrides Function GetBrush(r As RectangleF) As Brush
            Return New SolidBrush(Color)
        End Function
    End Class

    Public Class LinearGradientFill
        Inherits Fill
        Friend Color1 As Color, Color2 As Color, Mode As LinearGradientMode
        Private Sub New() : End Sub
        Public Sub New(color1 As Color, color2 As Color, mode As LinearGradientMode)
            Me.Color1 = color1 : Me.Color2 = color2 : Me.Mode = mode
        End Sub
        Friend Overrides Function GetBrush(r As RectangleF) As Brush
            Return New LinearGradientBrush(New RectangleF(r.X, r.Y, Math.Max(r.Width, 1), Math.Max(r.Height, 1)), Color1, Color2, Mode)
        End Function
    End Class

    Public Class HatchFill
        Inherits Fill
        Friend ForeColor As Color, BackColor As Color, Style As HatchStyle
        Private Sub New() : End Sub
        Public Sub New(foreColor As Color, backColor As Color, style As HatchStyle)
            Me.ForeColor = foreColor : Me.BackColor = backColor : Me.Style = style
        End Sub
        Friend Overrides Function GetBrush(r As RectangleF) As Brush
            Return New HatchBrush(Style, ForeColor, BackColor)
        End Function
    End Class

    Public Enum LineStyle
        Solid
    End Enum

    ' One line drawn on all four sides.
    Public Class Border
        Friend Line As BorderLine
        Private Sub New() : End Sub
        Public Sub New(line As BorderLine)
            Me.Line = line
        End Sub
        ''' <summary>
        ''' Line.Style is not read here, so every border is drawn as one solid rectangle. The
        ''' library's line styles also draw dashed and dotted lines.
        ''' </summary>
        Friend Sub Draw(g As Graphics, r As RectangleF)
            ' r and the line width are in screen pixels
            Using p As New Pen(Line.Color, Line.Width)
                g.DrawRectangle(p, r.X, r.Y, r.Width, r.Height)
            End Using
        End Sub
    End Class

    Public Class BorderLine
        Friend Style As LineStyle, Color As Color, Width As Single
        Private Sub New() : End Sub
        Public Sub New(style As LineStyle, color As Color, width As Single)
            Me.Style = style : Me.Color = color : Me.Width = width
        End Sub
    End Class
End Namespace
