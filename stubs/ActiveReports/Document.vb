' Stand-in for the commercial report engine (ActiveReports): the pages of a run, printing and the viewer.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace DataDynamics.ActiveReports.Document
    Public Class Page
        ' Copies of the printed Label/TextBox/Line/Shape controls, X/Y in inches from the page corner.
        Public ReadOnly Items As New List(Of ARControl)
    End Class

    Public Class Document
        Public ReadOnly W As Single = 8.27, H As Single = 11.69
        Public ReadOnly Pages As New List(Of Page)
        Public Printer As New PrinterSettings

        Public Sub Print(showPrintDialog As Boolean, showStatusDialog As Boolean, usePrintingThread As Boolean)
            Dim i = 0
            Using d As New PrintDocument With {.PrinterSettings = Printer}
                If Not showStatusDialog Then d.PrintController = New StandardPrintController
                For Each z As PaperSize In Printer.PaperSizes
                    If z.Kind = PaperKind.A4 Then d.DefaultPageSettings.PaperSize = z
                Next
                If showPrintDialog Then
                    Using f As New PrintDialog With {.Document = d}
                        If f.ShowDialog() <> DialogResult.OK Then Return
                    End Using
                End If
                AddHandler d.PrintPage, Sub(s, e)
                                            e.Graphics.PageUnit = GraphicsUnit.Point
                                            Draw(e.Graphics, Pages(i), -e.PageSettings.HardMarginX * 0.72F, -e.PageSettings.HardMarginY * 0.72F, 72)
                                            i += 1
                                            e.HasMorePages = i < Pages.Count
                                        End Sub
                If Pages.Count > 0 Then d.Print()
            End Using
        End Sub

        ' GDI+ renderer: k world units per inch, page corner at ox,oy.
        Public Shared Sub Draw(g As Graphics, p As Page, ox!, oy!, k!)
            For Each c In p.Items
                Dim r As New RectangleF(ox + c.X * k, oy + c.Y * k, c.W * k, c.H * k)
                If TypeOf c Is Line Then
                    g.DrawLine(Pens.Black, r.X, r.Y, r.Right, r.Bottom)
                ElseIf TypeOf c Is Shape Then
                    g.DrawRectangle(Pens.Black, r.X, r.Y, r.Width, r.Height)
                Else
                    Using f As New Font("IPAGothic", c.Size * k / 72, If(c.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.World), sf As New StringFormat(StringFormatFlags.NoWrap)
                        sf.Alignment = c.Align : sf.LineAlignment = StringAlignment.Center
                        g.DrawString(c.Text, f, Brushes.Black, r, sf)
                    End Using
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace DataDynamics.ActiveReports.Viewer
    Public Class Viewer : Inherits ScrollableControl
        Private d As Document.Document
        Public Sub New()
            AutoScroll = True : DoubleBuffered = True : ResizeRedraw = True : BackColor = Color.Gray
        End Sub
        Public Property Document As Document.Document
            Get
                Return d
            End Get
            Set(v As Document.Document)
                d = v : Invalidate()
            End Set
        End Property
        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e) : Focus()
        End Sub
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If d Is Nothing Then Return
            Dim k = 96, w = CInt(d.W * k), h = CInt(d.H * k), z = New Size(w + 20, d.Pages.Count * (h + 10) + 10)
            If AutoScrollMinSize <> z Then AutoScrollMinSize = z
            For i = 0 To d.Pages.Count - 1
                Dim r As New Rectangle(10 + AutoScrollPosition.X, 10 + i * (h + 10) + AutoScrollPosition.Y, w, h)
                If Not r.IntersectsWith(e.ClipRectangle) Then Continue For
                e.Graphics.FillRectangle(Brushes.White, r)
                Global.DataDynamics.ActiveReports.Document.Document.Draw(e.Graphics, d.Pages(i), r.X, r.Y, k)
            Next
        End Sub
    End Class
End Namespace
