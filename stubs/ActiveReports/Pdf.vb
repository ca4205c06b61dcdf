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

        Public Sub Export(document As Document.Document, filePath As String)
            If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New Ipa
            Dim pen As New XPen(XColors.Black, 0.5), al = {XStringFormats.CenterLeft, XStringFormats.Center, XStringFormats.CenterRight}
            Using pdf As New PdfSharp.Pdf.PdfDocument
                For Each p In document.Pages
                    Dim pp = pdf.AddPage()
                    pp.Width = XUnit.FromInch(document.W) : pp.Height = XUnit.FromInch(document.H)
                    Using g = XGraphics.FromPdfPage(pp)
                        For Each c In p.Items
                            Dim r As New XRect(c.X * 72, c.Y * 72, c.W * 72, c.H * 72)
                            If TypeOf c Is Line Then
                                g.DrawLine(pen, r.Left, r.Top, r.Right, r.Bottom)
                            ElseIf TypeOf c Is Shape Then
                                g.DrawRectangle(pen, r)
                            Else
                                g.Save() : g.IntersectClip(r)
                                g.DrawString(c.Text, New XFont("IPAGothic", c.Size, If(c.Bold, XFontStyleEx.Bold, XFontStyleEx.Regular)), XBrushes.Black, r, al(c.Align))
                                g.Restore()
                            End If
                        Next
                    End Using
                Next
                pdf.Save(filePath)
            End Using
        End Sub
    End Class

    Friend Class Ipa : Implements IFontResolver
        Public Function ResolveTypeface(familyName$, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo("ipag", bold, italic)
        End Function
        Public Function GetFont(faceName$) As Byte() Implements IFontResolver.GetFont
            Return IO.File.ReadAllBytes("/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf")
        End Function
    End Class
End Namespace
