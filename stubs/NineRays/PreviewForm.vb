' Stand-in for the NineRays reporting engine: the preview window that draws the prepared pages and the
' plain template window opened by ReportGenerator.DesignTemplate (NineRays.Reporting.View).
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Xml

Namespace NineRays.Reporting.View

    Public Class PreviewForm
        Inherits Form
        Private ReadOnly gen As ReportGenerator
        Private Shared ReadOnly PlainFont As New Font("Tahoma", 8)

        ''' <summary>
        ''' This window only lays the prepared pages out as fixed images at 96 dots per inch. The
        ''' library's preview window also prints, zooms and moves between pages.
        ''' </summary>
        Public Sub New(generator As ReportGenerator)
            gen = generator
            Text = "Preview"
            BackColor = Color.DimGray
            AutoScroll = True
        End Sub

        ' The pages are drawn when the window opens, after the generator has prepared them.
        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' Without a window manager (plain X servers) maximizing is done here.
            If WindowState = FormWindowState.Maximized Then Bounds = Screen.GetWorkingArea(Me)
            Dim y = 10
            For Each p In gen.Pages
                Dim pb As New PictureBox With {.Image = Render(p), .SizeMode = PictureBoxSizeMode.AutoSize, .Location = New Point(10, y)}
                Controls.Add(pb)
                y += pb.Height + 10
            Next
        End Sub

        ' Pixels at 96 dots per inch per internal unit (1/100 mm).
        Private Const Px As Single = 96 / 2540

        Private Shared Function Render(p As PreparedPage) As Bitmap
            Dim bmp As New Bitmap(CInt(p.Size.X * Px), CInt(p.Size.Y * Px))
            bmp.SetResolution(96, 96)
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                For Each it In p.Items
                    Draw(g, it)
                Next
            End Using
            Return bmp
        End Function

        Private Shared Sub Draw(g As Graphics, it As PreparedItem)
            Dim r = New RectangleF(it.Bounds.X * Px, it.Bounds.Y * Px, it.Bounds.Width * Px, it.Bounds.Height * Px), st = it.Style
            Dim shape = TryCast(it.Control, DOM.Shape), pic = TryCast(it.Control, DOM.Picture), tb = TryCast(it.Control, DOM.TextBox)
            If shape IsNot Nothing Then
                If shape.ShapeStyle Is Nothing Then Return
                Using path = shape.ShapeStyle.Path(r), pen As New Pen(Color.Black)
                    If st?.Fill IsNot Nothing Then g.FillPath(st.Fill.GetBrush(r), path)
                    g.DrawPath(pen, path)
                End Using
            ElseIf pic IsNot Nothing Then
                If pic.Image Is Nothing Then Return
                If r.Width > 0 AndAlso r.Height > 0 Then g.SetClip(r)
                g.DrawImage(pic.Image, r.X, r.Y)
                g.ResetClip()
            ElseIf tb Is Nothing Then
                ' the page or a band with a style of its own
                If st?.Fill IsNot Nothing Then g.FillRectangle(st.Fill.GetBrush(r), r)
            Else
                Dim font = If(st?.Font, PlainFont), a = CInt(tb.TextAlign)
                Dim col = If((a And &H444) <> 0, 2, If((a And &H222) <> 0, 1, 0)), row = If(a >= 256, 2, If(a >= 16, 1, 0))
                Dim fmt As New StringFormat With {.Alignment = col, .LineAlignment = row}
                ' Right to left mirrors the alignment: the near side is then the right one.
                If tb.RightToLeft = RightToLeft.Yes Then fmt.FormatFlags = StringFormatFlags.DirectionRightToLeft : col = 2 - col
                ' Here CanGrow only widens or heightens the box as it is drawn, over its
                ' neighbours, and CanShrink is never read. In the library, a growing text box
                ' makes its band taller and pushes the later bands down.
                If tb.CanGrow AndAlso it.Text <> "" Then
                    Dim m = g.MeasureString(it.Text, font)
                    If m.Width > r.Width Then r.X -= (m.Width - r.Width) * col / 2 : r.Width = m.Width
                    If m.Height > r.Height Then r.Y -= (m.Height - r.Height) * row / 2 : r.Height = m.Height
                    r.X = Math.Max(r.X, 0) : r.Y = Math.Max(r.Y, 0)
                End If
                If st?.Fill IsNot Nothing Then g.FillRectangle(st.Fill.GetBrush(r), r)
                If st?.Border IsNot Nothing Then st.Border.Draw(g, r)
                If it.Text <> "" Then g.DrawString(it.Text, font, If(st?.TextFill?.GetBrush(r), Brushes.Black), r, fmt)
            End If
        End Sub
    End Class

    ' The template's parts as a tree, each with its properties.
    Friend Class TemplateForm
        Inherits Form

        Friend Sub New(x As XmlDocument)
            Text = "Report Designer - " & x.DocumentElement.GetAttribute("Name")
            Size = New Size(640, 560)
            Dim tv As New TreeView With {.Dock = DockStyle.Fill}
            AddNode(tv.Nodes, x.DocumentElement)
            tv.ExpandAll()
            Controls.Add(tv)
        End Sub

        Private Shared Sub AddNode(nodes As TreeNodeCollection, e As XmlElement)
            Dim n = nodes.Add(e.Name & If(e.HasAttribute("Name"), " " & e.GetAttribute("Name"), ""))
            For Each a As XmlAttribute In e.Attributes
                n.Nodes.Add(a.Name & " = " & If(a.Value.Length > 60, a.Value.Substring(0, 60) & "...", a.Value))
            Next
            For Each c As XmlElement In e.SelectNodes("*")
                AddNode(n.Nodes, c)
            Next
        End Sub
    End Class
End Namespace
