<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDI0208
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PdfExport1 = New DataDynamics.ActiveReports.Export.Pdf.PdfExport
        Me.SuspendLayout()
        '
        'PdfExport1
        '
        Me.PdfExport1.Security.Permissions = CType((((((DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowPrint Or DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowModifyContents) Or DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowCopy) _
                    Or DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowModifyAnnotations) Or DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowFillIn) _
                    Or DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowAccessibleReaders Or DataDynamics.ActiveReports.Export.Pdf.PdfPermissions.AllowAssembly), DataDynamics.ActiveReports.Export.Pdf.PdfPermissions)
        '
        'frmDI0208
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(115, 26)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmDI0208"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TransparencyKey = System.Drawing.SystemColors.Control
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PdfExport1 As DataDynamics.ActiveReports.Export.Pdf.PdfExport

End Class
