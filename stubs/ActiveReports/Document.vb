' Stand-in for the commercial report engine (ActiveReports): the pages of a run, printing and the viewer.
Imports System.Drawing.Printing
Imports System.Windows.Forms

Namespace DataDynamics.ActiveReports.Document
    Public Class Page
        ' Copies of the printed Label/TextBox/Line/Shape controls, X/Y in inches from the page corner.
        Public ReadOnly Items As New List(Of ARControl)
    End Class

    Public Class Document
        ''' <summary>
        ''' Every page here is a fixed A4 portrait sheet, whereas ActiveReports takes page size and
        ''' orientation from the report's PageSettings.
        ''' </summary>
        Public ReadOnly W As Single = 8.27, H As Single = 11.69
        Public ReadOnly Pages As New List(Of Page)
        Public Printer As New PrinterSettings

        ''' <summary>
        ''' usePrintingThread is ignored and Print runs on the calling thread, and A4 is picked
        ''' whenever the printer lists it. ActiveReports can print on a separate thread when that
        ''' argument is True.
        ''' </summary>
        Public Sub Print(showPrintDialog As Boolean, showStatusDialog As Boolean, usePrintingThread As Boolean)
            Dim pageIndex = 0
            Using printDocument As New PrintDocument With {.PrinterSettings = Printer}
                If Not showStatusDialog Then printDocument.PrintController = New StandardPrintController
                For Each paper As PaperSize In Printer.PaperSizes
                    If paper.Kind = PaperKind.A4 Then printDocument.DefaultPageSettings.PaperSize = paper
                Next
                If showPrintDialog Then
                    Using dialog As New PrintDialog With {.Document = printDocument}
                        If dialog.ShowDialog() <> DialogResult.OK Then Return
                    End Using
                End If
                AddHandler printDocument.PrintPage, Sub(sender, args)
                                                        args.Graphics.PageUnit = GraphicsUnit.Point
                                                        Draw(args.Graphics, Pages(pageIndex), -args.PageSettings.HardMarginX * 0.72F, -args.PageSettings.HardMarginY * 0.72F, 72)
                                                        pageIndex += 1
                                                        args.HasMorePages = pageIndex < Pages.Count
                                                    End Sub
                If Pages.Count > 0 Then printDocument.Print()
            End Using
        End Sub

        ' GDI+ renderer: unitsPerInch world units per inch, page corner at originX,originY.
        Public Shared Sub Draw(canvas As Graphics, page As Page, originX!, originY!, unitsPerInch!)
            For Each item In page.Items
                Dim bounds As New RectangleF(originX + item.X * unitsPerInch, originY + item.Y * unitsPerInch, item.W * unitsPerInch, item.H * unitsPerInch)
                If TypeOf item Is Line Then
                    canvas.DrawLine(Pens.Black, bounds.X, bounds.Y, bounds.Right, bounds.Bottom)
                ElseIf TypeOf item Is Shape Then
                    canvas.DrawRectangle(Pens.Black, bounds.X, bounds.Y, bounds.Width, bounds.Height)
                Else
                    Using textFont As New Font("IPAGothic", item.Size * unitsPerInch / 72, If(item.Bold, FontStyle.Bold, FontStyle.Regular), GraphicsUnit.World), textFormat As New StringFormat(StringFormatFlags.NoWrap)
                        textFormat.Alignment = item.Align : textFormat.LineAlignment = StringAlignment.Center
                        canvas.DrawString(item.Text, textFont, Brushes.Black, bounds, textFormat)
                    End Using
                End If
            Next
        End Sub
    End Class
End Namespace

Namespace DataDynamics.ActiveReports.Viewer
    Public Class Viewer : Inherits ScrollableControl
        Private shownDocument As Document.Document
        Public Sub New()
            AutoScroll = True : DoubleBuffered = True : ResizeRedraw = True : BackColor = Color.Gray
        End Sub
        Public Property Document As Document.Document
            Get
                Return shownDocument
            End Get
            Set(value As Document.Document)
                shownDocument = value : Invalidate()
            End Set
        End Property
        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e) : Focus()
        End Sub
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If shownDocument Is Nothing Then Return
            Dim pixelsPerInch = 96, pageWidth = CInt(shownDocument.W * pixelsPerInch), pageHeight = CInt(shownDocument.H * pixelsPerInch), scrollSize = New Size(pageWidth + 20, shownDocument.Pages.Count * (pageHeight + 10) + 10)
            If AutoScrollMinSize <> scrollSize Then AutoScrollMinSize = scrollSize
            For pageIndex = 0 To shownDocument.Pages.Count - 1
                Dim pageBounds As New Rectangle(10 + AutoScrollPosition.X, 10 + pageIndex * (pageHeight + 10) + AutoScrollPosition.Y, pageWidth, pageHeight)
                If Not pageBounds.IntersectsWith(e.ClipRectangle) Then Continue For
                e.Graphics.FillRectangle(Brushes.White, pageBounds)
                Global.DataDynamics.ActiveReports.Document.Document.Draw(e.Graphics, shownDocument.Pages(pageIndex), pageBounds.X, pageBounds.Y, pixelsPerInch)
            Next
        End Sub
    End Class
End Namespace
