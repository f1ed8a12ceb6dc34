' Stand-in for the NineRays reporting engine: the report document tree (NineRays.Reporting.DOM)
' and the shape styles (NineRays.Reporting.Components). Lengths are in internal units of 1/100 mm.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports NineRays.Basics.Drawing
Imports NineRays.Reporting.Components

Namespace NineRays.Reporting.DOM

    Public Enum ScriptLanguage
        VBScript
    End Enum

    Public Enum PictureSizeMode
        Normal
    End Enum

    Public Class Document
        Public Name As String, Description As String, MetricUnit As Unit
        Public ScriptLanguage As ScriptLanguage
        Public DoublePass As Boolean
        Public ReadOnly StyleSheet As New StyleSheet
        Public ReadOnly Pages As New List(Of Page)
    End Class

    Public Class StyleSheet
        Public ReadOnly Styles As New List(Of Style)
    End Class

    Public Class Style
        Public Name As String, Font As Font, Fill As Fill, TextFill As Fill, Border As Border
    End Class

    Public Class Page
        Public Name As String, StyleName As String
        Public PaperKind As PaperKind
        ' Orientation names the direction the lines run across the sheet: Horizontal (ClassReport's
        ' default, which lays 210 mm wide bands on A4) is the upright sheet, Vertical the turned one.
        Public Orientation As System.Windows.Forms.Orientation
        Public ReadOnly Controls As New List(Of ReportControl)

        Public ReadOnly Property Size As Vector
            Get
                Dim w As Single = 210, h As Single = 297
                Select Case PaperKind
                    Case PaperKind.A3 : w = 297 : h = 420
                    Case PaperKind.A5 : w = 148 : h = 210
                    Case PaperKind.B4 : w = 250 : h = 353
                    Case PaperKind.B5 : w = 182 : h = 257
                    Case PaperKind.Letter : w = 215.9 : h = 279.4
                    Case PaperKind.Legal : w = 215.9 : h = 355.6
                End Select
                Dim v = If(Orientation = System.Windows.Forms.Orientation.Vertical, New Vector(h, w), New Vector(w, h))
                Return v.ConvertUnits(Unit.Millimeter, Unit.InternalUnit)
            End Get
        End Property
    End Class

    Public MustInherit Class ReportControl
        Public Name As String, StyleName As String
        Public Location As Vector, Size As Vector
        Public CanGrow As Boolean, CanShrink As Boolean
        Public ReadOnly DataBindings As New List(Of ReportDataBinding)
    End Class

    ' Bands on a page or in a data band; Prepare stacks Header, the Detail of each row and Footer.
    Public MustInherit Class Band
        Inherits ReportControl
        Public ReadOnly Controls As New List(Of ReportControl)
        Public ReadOnly Aggregates As New List(Of Aggregate)
    End Class

    Public Class PageHeader : Inherits Band : End Class
    Public Class PageFooter : Inherits Band : End Class
    Public Class Header : Inherits Band : End Class
    Public Class Detail : Inherits Band : End Class
    Public Class Footer : Inherits Band : End Class

    ' Runs over the rows of DataSource: "Name.Table" is table Table of the data source Name.
    Public Class DataBand
        Inherits Band
        Public DataSource As String
    End Class

    Public Class TextBox
        Inherits ReportControl
        Public Text As String
        Public TextAlign As ContentAlignment
        Public RightToLeft As System.Windows.Forms.RightToLeft
    End Class

    Public Class Picture
        Inherits ReportControl
        Public Image As Image
        Public SizeMode As PictureSizeMode
    End Class

    Public Class Shape
        Inherits ReportControl
        Public ShapeStyle As ShapeStyle
    End Class

    ' Binds a property ("Value" or "StyleName") to an expression evaluated by ReportGenerator.Prepare.
    Public Class ReportDataBinding
        Friend PropertyName As String, Expression As String
        Private Sub New() : End Sub
        Public Sub New(propertyName As String, expression As String)
            Me.PropertyName = propertyName : Me.Expression = expression
        End Sub
    End Class

    Public Class Aggregate
        Public Name As String, Expression As String
    End Class

    Public Class AggregateGroup
        Public Expression As String
    End Class
End Namespace

Namespace NineRays.Reporting.Components

    ' The outline of a shape: a polygon of x, y fractions of its bounds.
    Public MustInherit Class ShapeStyle
        Friend Function Path(r As RectangleF) As GraphicsPath
            Dim xy As Single()
            Select Case [GetType].Name
                Case "ArrowShape" : xy = {0, 0.3, 0.6, 0.3, 0.6, 0, 1, 0.5, 0.6, 1, 0.6, 0.7, 0, 0.7}
                Case "DiamondShape" : xy = {0.5, 0, 1, 0.5, 0.5, 1, 0, 0.5}
                Case "EllipseShape" : xy = Round(40, 1, 1)
                Case "LineShape" : xy = {0, 0, 1, 1, 0, 0}
                Case "ParallelogramShape" : xy = {0.25, 0, 1, 0, 0.75, 1, 0, 1}
                Case "RectTriangleShape" : xy = {0, 0, 1, 1, 0, 1}
                Case "RoundRectangleShape" : xy = Round(40, 1, 0.2)
                Case "StarShape" : xy = Round(10, 0.4, 1)
                Case "TriangleShape" : xy = {0.5, 0, 1, 1, 0, 1}
                Case Else : xy = {0, 0, 1, 0, 1, 1, 0, 1}
            End Select
            Dim pts(xy.Length \ 2 - 1) As PointF
            For i = 0 To pts.Length - 1
                pts(i) = New PointF(r.X + xy(2 * i) * r.Width, r.Y + xy(2 * i + 1) * r.Height)
            Next
            Path = New GraphicsPath
            Path.AddPolygon(pts)
        End Function

        ' n points around the centre, every other one at radius inner (1 = the edge); a power below 1
        ' squares the curve off towards the corners.
        Private Shared Function Round(n As Integer, inner As Double, power As Double) As Single()
            Dim xy(2 * n - 1) As Single
            For i = 0 To n - 1
                Dim a = 2 * Math.PI * i / n, k = If(i Mod 2 = 1, inner, 1) / 2
                xy(2 * i) = 0.5 + k * Math.Sign(Math.Sin(a)) * Math.Abs(Math.Sin(a)) ^ power
                xy(2 * i + 1) = 0.5 - k * Math.Sign(Math.Cos(a)) * Math.Abs(Math.Cos(a)) ^ power
            Next
            Return xy
        End Function
    End Class

    Public Class ArrowShape : Inherits ShapeStyle : End Class
    Public Class DiamondShape : Inherits ShapeStyle : End Class
    Public Class EllipseShape : Inherits ShapeStyle : End Class
    Public Class LineShape : Inherits ShapeStyle : End Class
    Public Class ParallelogramShape : Inherits ShapeStyle : End Class
    Public Class RectangleShape : Inherits ShapeStyle : End Class
    Public Class RectTriangleShape : Inherits ShapeStyle : End Class
    Public Class RoundRectangleShape : Inherits ShapeStyle : End Class
    Public Class StarShape : Inherits ShapeStyle : End Class
    Public Class TriangleShape : Inherits ShapeStyle : End Class
End Namespace
