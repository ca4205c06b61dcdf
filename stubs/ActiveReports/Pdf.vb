' Stand-in for the commercial report engine (ActiveReports): PDF export through PDFsharp.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts

Namespace DataDynamics.ActiveReports.Export.Pdf
    <Flags> Public Enum PdfPermissions
        None = 0
        AllowPrint = 1
        AllowModifyContents = 2
        AllowCopy = 4
        AllowModifyAnnotations = 8
        AllowFillIn = 16
        AllowAccessibleReaders = 32
        AllowAssembly = 64
    End Enum
    Public Class PdfSecurity
        Public Permissions As PdfPermissions
    End Class

    Public Class PdfExport
        Public ReadOnly Security As New PdfSecurity

        ''' <summary>
        ''' Security.Permissions is never read, so the saved PDF carries no permission restrictions,
        ''' unlike ActiveReports, which applies them. Text is always drawn in IPAGothic.
        ''' </summary>
        Public Sub Export(document As Document.Document, filePath As String)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New IpaFontResolver
            Dim linePen As New XPen(XColors.Black, 0.5), alignments = {XStringFormats.CenterLeft, XStringFormats.Center, XStringFormats.CenterRight}
            Using pdf As New PdfSharp.Pdf.PdfDocument
                For Each page In document.Pages
                    Dim pdfPage = pdf.AddPage()
                    pdfPage.Width = XUnit.FromInch(document.W) : pdfPage.Height = XUnit.FromInch(document.H)
                    Using canvas = XGraphics.FromPdfPage(pdfPage)
                        For Each item In page.Items
                            Dim bounds As New XRect(item.X * 72, item.Y * 72, item.W * 72, item.H * 72)
                            If TypeOf item Is Line Then
                                canvas.DrawLine(linePen, bounds.Left, bounds.Top, bounds.Right, bounds.Bottom)
                            ElseIf TypeOf item Is Shape Then
                                canvas.DrawRectangle(linePen, bounds)
                            Else
                                canvas.Save() : canvas.IntersectClip(bounds)
                                canvas.DrawString(item.Text, New XFont("IPAGothic", item.Size, If(item.Bold, XFontStyleEx.Bold, XFontStyleEx.Regular)), XBrushes.Black, bounds, alignments(item.Align))
                                canvas.Restore()
                            End If
                        Next
                    End Using
                Next
                pdf.Save(filePath)
            End Using
        End Sub
    End Class

    Friend Class IpaFontResolver : Implements IFontResolver
        Public Function ResolveTypeface(familyName$, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("ipag", bold, italic)
        End Function
        Public Function GetFont(faceName$) As Byte() Implements IFontResolver.GetFont
            Return IO.File.ReadAllBytes("/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf")
        End Function
    End Class
End Namespace
