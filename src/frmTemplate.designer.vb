<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTemplate
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    'プリント範囲：７行（項目名＋From～To）、ヘッダー、フッター
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CntHP = New CntHP
        Me.CntFP = New CntFP
        Me.txt店舗From = New TextBox : Me.txt店舗To = New TextBox
        Me.txt日付From = New TextBox : Me.txt日付To = New TextBox
        Me.txt仕入先From = New TextBox : Me.txt仕入先To = New TextBox
        Me.txt担当者From = New TextBox : Me.txt担当者To = New TextBox
        Me.txt委託From = New TextBox : Me.txt委託To = New TextBox
        Me.txtレポートFrom = New TextBox : Me.txtレポートTo = New TextBox
        Me.txt年月日From = New TextBox : Me.txt年月日To = New TextBox
        Me.SuspendLayout()
        mtxt範囲 = New TextBox() {txt店舗From, txt店舗To, txt日付From, txt日付To, txt仕入先From, txt仕入先To, _
            txt担当者From, txt担当者To, txt委託From, txt委託To, txtレポートFrom, txtレポートTo, txt年月日From, txt年月日To}
        For i As Integer = 0 To 6
            mlbl項目(i) = New Label With {.AutoSize = True, .Location = New Point(90, 92 + i * 34)}
            Dim lbl As New Label With {.Text = "～", .AutoSize = True, .Location = New Point(325, 92 + i * 34)}
            mtxt範囲(i * 2).SetBounds(200, 88 + i * 34, 115, 19)
            mtxt範囲(i * 2 + 1).SetBounds(350, 88 + i * 34, 115, 19)
            Me.Controls.AddRange(New Control() {mlbl項目(i), lbl, mtxt範囲(i * 2), mtxt範囲(i * 2 + 1)})
        Next
        Me.Controls.Add(Me.CntHP)
        Me.Controls.Add(Me.CntFP)
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 420)
        Me.KeyPreview = True
        Me.Name = "frmTemplate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
    End Sub

    Public WithEvents CntHP As CntHP
    Public WithEvents CntFP As CntFP
    Friend WithEvents txt店舗From, txt店舗To, txt日付From, txt日付To, txt仕入先From, txt仕入先To, txt担当者From, txt担当者To As TextBox
    Friend WithEvents txt委託From, txt委託To, txtレポートFrom, txtレポートTo, txt年月日From, txt年月日To As TextBox
    Private mtxt範囲() As TextBox
    Private mlbl項目(6) As Label
End Class
