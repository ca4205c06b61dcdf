' Prints a paginated report from an embedded layout resource, grouping records by the TENPO field
' and then by SIIRE, with each SIIRE group starting on a new page. InitializeReport loads the
' layout and binds every section and control field to the loaded objects. The DataInitialize
' handler then sets the grouping, the page-count summaries and the header text taken from the
' shared form gFrmプリント範囲. While printing, the Detail Format handler numbers rows with a counter
' that GroupHeader3's AfterPrint handler resets. GroupHeader3's BeforePrint handler shows the
' page-number labels only when a group spans two or more pages.
Imports DataDynamics.ActiveReports
Imports DataDynamics.ActiveReports.Document

Public Class rptHacyuDI
    Inherits DataDynamics.ActiveReports.ActiveReport

    ''' <summary>
    ''' Increased once per detail row alongside mintLineGyo and set back to zero with it after
    ''' GroupHeader3 prints.
    ''' </summary>
    Dim mintLineCnt As Integer = 0
    ''' <summary>
    ''' Running row number inside the current SIIRE group and the value written into txtLINE. It
    ''' starts at 0, so the first detail row after a group header prints as 1.
    ''' </summary>
    Dim mintLineGyo As Integer = 0

    ''' <summary>
    ''' The layout has to be loaded here, before the engine raises DataInitialize, because every
    ''' section and control field stays Nothing until InitializeReport assigns it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitializeReport()
    End Sub
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to a section only when InitializeReport
    ''' assigns it. Until then these fields are Nothing and no section events are wired.
    ''' </summary>
    Private WithEvents ReportHeader As DataDynamics.ActiveReports.ReportHeader = Nothing
    Public WithEvents PageHeader As DataDynamics.ActiveReports.PageHeader = Nothing
    Private WithEvents GroupHeader2 As DataDynamics.ActiveReports.GroupHeader = Nothing
    Private WithEvents GroupHeader3 As DataDynamics.ActiveReports.GroupHeader = Nothing
    Private WithEvents GroupHeader5 As DataDynamics.ActiveReports.GroupHeader = Nothing
    Private WithEvents Detail As DataDynamics.ActiveReports.Detail = Nothing
    Private WithEvents GroupFooter5 As DataDynamics.ActiveReports.GroupFooter = Nothing
    Private WithEvents GroupFooter3 As DataDynamics.ActiveReports.GroupFooter = Nothing
    Private WithEvents GroupFooter2 As DataDynamics.ActiveReports.GroupFooter = Nothing
    Private WithEvents PageFooter As DataDynamics.ActiveReports.PageFooter = Nothing
    Private WithEvents ReportFooter As DataDynamics.ActiveReports.ReportFooter = Nothing
    ''' <summary>
    ''' Control fields are not created in code. InitializeReport assigns each one from the loaded
    ''' layout by its position in a section's Controls collection.
    ''' </summary>
    Private lblDATE As DataDynamics.ActiveReports.Label
    Private txtTitle As DataDynamics.ActiveReports.TextBox
    Private lblH6 As DataDynamics.ActiveReports.Label
    Private Shape7 As DataDynamics.ActiveReports.Shape
    Private txtDDATE As DataDynamics.ActiveReports.TextBox
    Private lblH4 As DataDynamics.ActiveReports.Label
    Private Shape6 As DataDynamics.ActiveReports.Shape
    Private txtDENP As DataDynamics.ActiveReports.TextBox
    Private Label2 As DataDynamics.ActiveReports.Label
    Private Shape3 As DataDynamics.ActiveReports.Shape
    Private txtTENPO_NM As DataDynamics.ActiveReports.TextBox
    Private txtTENPO As DataDynamics.ActiveReports.TextBox
    Private Label As DataDynamics.ActiveReports.Label
    Private txtPageTotal As DataDynamics.ActiveReports.TextBox
    Private txtPageNum As DataDynamics.ActiveReports.TextBox
    Private lblHifun As DataDynamics.ActiveReports.Label
    Private txtSIIRE_NM As DataDynamics.ActiveReports.TextBox
    Private Label11 As DataDynamics.ActiveReports.Label
    Private Line17 As DataDynamics.ActiveReports.Line
    Private lblAddress1 As DataDynamics.ActiveReports.Label
    Private lblAddress2 As DataDynamics.ActiveReports.Label
    Private lblTel As DataDynamics.ActiveReports.Label
    Private lblFax As DataDynamics.ActiveReports.Label
    Private lblCompany As DataDynamics.ActiveReports.Label
    Private lbl発注日開始 As DataDynamics.ActiveReports.Label
    Private lbl発注日から As DataDynamics.ActiveReports.Label
    Private txt発注日Start As DataDynamics.ActiveReports.TextBox
    Private txt発注日End As DataDynamics.ActiveReports.TextBox
    Private lblH18 As DataDynamics.ActiveReports.Label
    Private Label1 As DataDynamics.ActiveReports.Label
    Private lblH16 As DataDynamics.ActiveReports.Label
    Private lblH17 As DataDynamics.ActiveReports.Label
    Private lblH19 As DataDynamics.ActiveReports.Label
    Private lblH23 As DataDynamics.ActiveReports.Label
    Private lblH25 As DataDynamics.ActiveReports.Label
    Private Line52 As DataDynamics.ActiveReports.Line
    Private Line53 As DataDynamics.ActiveReports.Line
    Private Line54 As DataDynamics.ActiveReports.Line
    Private Line56 As DataDynamics.ActiveReports.Line
    Private Line58 As DataDynamics.ActiveReports.Line
    Private Line59 As DataDynamics.ActiveReports.Line
    Private Line61 As DataDynamics.ActiveReports.Line
    Private Line62 As DataDynamics.ActiveReports.Line
    Private Line63 As DataDynamics.ActiveReports.Line
    Private Line16 As DataDynamics.ActiveReports.Line
    Private txtBIKO As DataDynamics.ActiveReports.TextBox
    Private txtUKINS As DataDynamics.ActiveReports.TextBox
    Private txtMAKER_NM As DataDynamics.ActiveReports.TextBox
    Private txtLINE As DataDynamics.ActiveReports.TextBox
    Private txtJAN_NM As DataDynamics.ActiveReports.TextBox
    Private txtJAN As DataDynamics.ActiveReports.TextBox
    Private txtKOSU As DataDynamics.ActiveReports.TextBox
    Private Line64 As DataDynamics.ActiveReports.Line
    Private Line65 As DataDynamics.ActiveReports.Line
    Private Line66 As DataDynamics.ActiveReports.Line
    Private Line67 As DataDynamics.ActiveReports.Line
    Private Line69 As DataDynamics.ActiveReports.Line
    Private Line71 As DataDynamics.ActiveReports.Line
    Private Line72 As DataDynamics.ActiveReports.Line
    Private Line74 As DataDynamics.ActiveReports.Line
    Private Line76 As DataDynamics.ActiveReports.Line
    Private Line75 As DataDynamics.ActiveReports.Line

#Region " ActiveReports デザイナで生成されたコード "

    Private Line5 As DataDynamics.ActiveReports.Line
    Private Label7 As DataDynamics.ActiveReports.Label
    Private txtTKOSU As DataDynamics.ActiveReports.TextBox
    Private Line6 As DataDynamics.ActiveReports.Line
    Private Line10 As DataDynamics.ActiveReports.Line
    Private Line13 As DataDynamics.ActiveReports.Line
    Private txtTUKEI As DataDynamics.ActiveReports.TextBox

    Public Sub InitializeReport()
        ' Reads the layout from a resource embedded in this assembly, so the resource name has to
        ' match the namespace and file name the resource was built with, or loading fails.
        Me.LoadLayout(Me.GetType, "DI0208.rptHacyuDI.rpx")
        ' Sections are looked up by name, so these names have to match the section names stored in
        ' the layout.
        Me.ReportHeader = CType(Me.Sections("ReportHeader"), DataDynamics.ActiveReports.ReportHeader)
        Me.PageHeader = CType(Me.Sections("PageHeader"), DataDynamics.ActiveReports.PageHeader)
        Me.GroupHeader2 = CType(Me.Sections("GroupHeader2"), DataDynamics.ActiveReports.GroupHeader)
        Me.GroupHeader3 = CType(Me.Sections("GroupHeader3"), DataDynamics.ActiveReports.GroupHeader)
        Me.GroupHeader5 = CType(Me.Sections("GroupHeader5"), DataDynamics.ActiveReports.GroupHeader)
        Me.Detail = CType(Me.Sections("Detail"), DataDynamics.ActiveReports.Detail)
        Me.GroupFooter5 = CType(Me.Sections("GroupFooter5"), DataDynamics.ActiveReports.GroupFooter)
        Me.GroupFooter3 = CType(Me.Sections("GroupFooter3"), DataDynamics.ActiveReports.GroupFooter)
        Me.GroupFooter2 = CType(Me.Sections("GroupFooter2"), DataDynamics.ActiveReports.GroupFooter)
        Me.PageFooter = CType(Me.Sections("PageFooter"), DataDynamics.ActiveReports.PageFooter)
        Me.ReportFooter = CType(Me.Sections("ReportFooter"), DataDynamics.ActiveReports.ReportFooter)
        ' Controls are taken by index, so the order of controls in each layout section has to
        ' match these indexes. If a control is moved or inserted in the layout, the CType cast
        ' fails, or a field is bound to the wrong control of the same type.
        Me.lblDATE = CType(Me.PageHeader.Controls(0), DataDynamics.ActiveReports.Label)
        Me.txtTitle = CType(Me.PageHeader.Controls(1), DataDynamics.ActiveReports.TextBox)
        Me.lblH6 = CType(Me.PageHeader.Controls(2), DataDynamics.ActiveReports.Label)
        Me.Shape7 = CType(Me.PageHeader.Controls(3), DataDynamics.ActiveReports.Shape)
        Me.txtDDATE = CType(Me.PageHeader.Controls(4), DataDynamics.ActiveReports.TextBox)
        Me.lblH4 = CType(Me.PageHeader.Controls(5), DataDynamics.ActiveReports.Label)
        Me.Shape6 = CType(Me.PageHeader.Controls(6), DataDynamics.ActiveReports.Shape)
        Me.txtDENP = CType(Me.PageHeader.Controls(7), DataDynamics.ActiveReports.TextBox)
        Me.Label2 = CType(Me.GroupHeader3.Controls(0), DataDynamics.ActiveReports.Label)
        Me.Shape3 = CType(Me.GroupHeader3.Controls(1), DataDynamics.ActiveReports.Shape)
        Me.txtTENPO_NM = CType(Me.GroupHeader3.Controls(2), DataDynamics.ActiveReports.TextBox)
        Me.txtTENPO = CType(Me.GroupHeader3.Controls(3), DataDynamics.ActiveReports.TextBox)
        Me.Label = CType(Me.GroupHeader3.Controls(4), DataDynamics.ActiveReports.Label)
        Me.txtPageTotal = CType(Me.GroupHeader3.Controls(5), DataDynamics.ActiveReports.TextBox)
        Me.txtPageNum = CType(Me.GroupHeader3.Controls(6), DataDynamics.ActiveReports.TextBox)
        Me.lblHifun = CType(Me.GroupHeader3.Controls(7), DataDynamics.ActiveReports.Label)
        Me.txtSIIRE_NM = CType(Me.GroupHeader3.Controls(8), DataDynamics.ActiveReports.TextBox)
        Me.Label11 = CType(Me.GroupHeader3.Controls(9), DataDynamics.ActiveReports.Label)
        Me.Line17 = CType(Me.GroupHeader3.Controls(10), DataDynamics.ActiveReports.Line)
        Me.lblAddress1 = CType(Me.GroupHeader3.Controls(11), DataDynamics.ActiveReports.Label)
        Me.lblAddress2 = CType(Me.GroupHeader3.Controls(12), DataDynamics.ActiveReports.Label)
        Me.lblTel = CType(Me.GroupHeader3.Controls(13), DataDynamics.ActiveReports.Label)
        Me.lblFax = CType(Me.GroupHeader3.Controls(14), DataDynamics.ActiveReports.Label)
        Me.lblCompany = CType(Me.GroupHeader3.Controls(15), DataDynamics.ActiveReports.Label)
        Me.lbl発注日開始 = CType(Me.GroupHeader3.Controls(16), DataDynamics.ActiveReports.Label)
        Me.lbl発注日から = CType(Me.GroupHeader3.Controls(17), DataDynamics.ActiveReports.Label)
        Me.txt発注日Start = CType(Me.GroupHeader3.Controls(18), DataDynamics.ActiveReports.TextBox)
        Me.txt発注日End = CType(Me.GroupHeader3.Controls(19), DataDynamics.ActiveReports.TextBox)
        Me.lblH18 = CType(Me.GroupHeader5.Controls(0), DataDynamics.ActiveReports.Label)
        Me.Label1 = CType(Me.GroupHeader5.Controls(1), DataDynamics.ActiveReports.Label)
        Me.lblH16 = CType(Me.GroupHeader5.Controls(2), DataDynamics.ActiveReports.Label)
        Me.lblH17 = CType(Me.GroupHeader5.Controls(3), DataDynamics.ActiveReports.Label)
        Me.lblH19 = CType(Me.GroupHeader5.Controls(4), DataDynamics.ActiveReports.Label)
        Me.lblH23 = CType(Me.GroupHeader5.Controls(5), DataDynamics.ActiveReports.Label)
        Me.lblH25 = CType(Me.GroupHeader5.Controls(6), DataDynamics.ActiveReports.Label)
        Me.Line52 = CType(Me.GroupHeader5.Controls(7), DataDynamics.ActiveReports.Line)
        Me.Line53 = CType(Me.GroupHeader5.Controls(8), DataDynamics.ActiveReports.Line)
        Me.Line54 = CType(Me.GroupHeader5.Controls(9), DataDynamics.ActiveReports.Line)
        Me.Line56 = CType(Me.GroupHeader5.Controls(10), DataDynamics.ActiveReports.Line)
        Me.Line58 = CType(Me.GroupHeader5.Controls(11), DataDynamics.ActiveReports.Line)
        Me.Line59 = CType(Me.GroupHeader5.Controls(12), DataDynamics.ActiveReports.Line)
        Me.Line61 = CType(Me.GroupHeader5.Controls(13), DataDynamics.ActiveReports.Line)
        Me.Line62 = CType(Me.GroupHeader5.Controls(14), DataDynamics.ActiveReports.Line)
        Me.Line63 = CType(Me.GroupHeader5.Controls(15), DataDynamics.ActiveReports.Line)
        Me.Line16 = CType(Me.GroupHeader5.Controls(16), DataDynamics.ActiveReports.Line)
        ' Detail row controls come from indexes 0 to 16 of the Detail section. txtLINE is the box
        ' the Format handler fills with the row number.
        Me.txtBIKO = CType(Me.Detail.Controls(0), DataDynamics.ActiveReports.TextBox)
        Me.txtUKINS = CType(Me.Detail.Controls(1), DataDynamics.ActiveReports.TextBox)
        Me.txtMAKER_NM = CType(Me.Detail.Controls(2), DataDynamics.ActiveReports.TextBox)
        Me.txtLINE = CType(Me.Detail.Controls(3), DataDynamics.ActiveReports.TextBox)
        Me.txtJAN_NM = CType(Me.Detail.Controls(4), DataDynamics.ActiveReports.TextBox)
        Me.txtJAN = CType(Me.Detail.Controls(5), DataDynamics.ActiveReports.TextBox)
        Me.txtKOSU = CType(Me.Detail.Controls(6), DataDynamics.ActiveReports.TextBox)
        Me.Line64 = CType(Me.Detail.Controls(7), DataDynamics.ActiveReports.Line)
        Me.Line65 = CType(Me.Detail.Controls(8), DataDynamics.ActiveReports.Line)
        Me.Line66 = CType(Me.Detail.Controls(9), DataDynamics.ActiveReports.Line)
        Me.Line67 = CType(Me.Detail.Controls(10), DataDynamics.ActiveReports.Line)
        Me.Line69 = CType(Me.Detail.Controls(11), DataDynamics.ActiveReports.Line)
        Me.Line71 = CType(Me.Detail.Controls(12), DataDynamics.ActiveReports.Line)
        Me.Line72 = CType(Me.Detail.Controls(13), DataDynamics.ActiveReports.Line)
        Me.Line74 = CType(Me.Detail.Controls(14), DataDynamics.ActiveReports.Line)
        Me.Line76 = CType(Me.Detail.Controls(15), DataDynamics.ActiveReports.Line)
        Me.Line75 = CType(Me.Detail.Controls(16), DataDynamics.ActiveReports.Line)
        ' Footer controls for GroupFooter5. No code here sets their values, so they show whatever
        ' the layout binds them to.
        Me.Line5 = CType(Me.GroupFooter5.Controls(0), DataDynamics.ActiveReports.Line)
        Me.Label7 = CType(Me.GroupFooter5.Controls(1), DataDynamics.ActiveReports.Label)
        Me.txtTKOSU = CType(Me.GroupFooter5.Controls(2), DataDynamics.ActiveReports.TextBox)
        Me.Line6 = CType(Me.GroupFooter5.Controls(3), DataDynamics.ActiveReports.Line)
        Me.Line10 = CType(Me.GroupFooter5.Controls(4), DataDynamics.ActiveReports.Line)
        Me.Line13 = CType(Me.GroupFooter5.Controls(5), DataDynamics.ActiveReports.Line)
        Me.txtTUKEI = CType(Me.GroupFooter5.Controls(6), DataDynamics.ActiveReports.TextBox)
    End Sub

#End Region

    ''' <summary>
    ''' Runs once, before any data is read, so grouping and summary settings set here apply to the
    ''' whole run.
    ''' </summary>
    Private Sub rptHacyuDI_DataInitialize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DataInitialize
        With Me
            ' Single-line name boxes together with a detail section that cannot grow keep every
            ' detail row at the height set in the layout, so long maker or item names are cut off
            ' instead of making the row taller.
            .txtMAKER_NM.MultiLine = False
            .txtJAN_NM.MultiLine = False
            .Detail.CanGrow = False
        End With

        ' Groups break whenever the DataField value changes between consecutive records, so the
        ' data source has to be sorted by TENPO and then by SIIRE for each store and supplier to
        ' form one group.
        With GroupHeader2
            .DataField = "TENPO"
            ' GroupKeepTogether.All and KeepTogether ask the engine to keep the group and its
            ' header on one page when they fit.
            .GroupKeepTogether = DataDynamics.ActiveReports.GroupKeepTogether.All
            .KeepTogether = True
            .NewPage = DataDynamics.ActiveReports.NewPage.None
            .RepeatStyle = DataDynamics.ActiveReports.RepeatStyle.All
        End With

        With GroupHeader3
            .DataField = "SIIRE"
            .GroupKeepTogether = DataDynamics.ActiveReports.GroupKeepTogether.All
            .KeepTogether = True
            ' NewPage.Before starts every SIIRE group on a fresh page. Together with the
            ' group-scoped page counts below, this lets each group's page numbering start at 1.
            .NewPage = DataDynamics.ActiveReports.NewPage.Before
            ' The header repeats at the top of every page the group spans, including pages that
            ' carry no detail rows, so the store, supplier and page number show on each page.
            .RepeatStyle = DataDynamics.ActiveReports.RepeatStyle.OnPageIncludeNoDetail
        End With

        ' PageCount running within the group gives the current page number inside the SIIRE group.
        ' For example, the second page of a three-page group shows 2.
        With txtPageNum
            .SummaryGroup = "GroupHeader3"
            .SummaryRunning = DataDynamics.ActiveReports.SummaryRunning.Group
            .SummaryType = DataDynamics.ActiveReports.SummaryType.PageCount
        End With

        ' With no running scope, the PageCount summary gives the total pages of the SIIRE group,
        ' for example 3 for a group that spans three pages. BeforePrint reads this value.
        With txtPageTotal
            .SummaryGroup = "GroupHeader3"
            .SummaryRunning = DataDynamics.ActiveReports.SummaryRunning.None
            .SummaryType = DataDynamics.ActiveReports.SummaryType.PageCount
        End With
        ' Format fills in the current date and time around the fixed label text, so every page
        ' shows the moment the report was started and not the moment each page printed.
        lblDATE.Text = Format(Now, "印字日時 : yyyy年MM月dd日 HH:mm:ss")
        ' Company details come from gudtSystmInfo on the shared form gFrmプリント範囲, which has to
        ' exist and be filled in before the report runs.
        With gFrmプリント範囲
            lblCompany.Text = .gudtSystmInfo.mstrNM
            lblAddress1.Text = .gudtSystmInfo.mstrADDR1
            lblAddress2.Text = .gudtSystmInfo.mstrADDR2
            lblTel.Text = "TEL: " & .gudtSystmInfo.mstrTEL
            lblFax.Text = "FAX: " & .gudtSystmInfo.mstrFAX
        End With
        ' The date range is copied as the text shown on the form, with no parsing or reformatting.
        txt発注日Start.Text = gFrmプリント範囲.txt日付From.Text
        txt発注日End.Text = gFrmプリント範囲.txt日付To.Text
        ' When the form hides its end-date box, the report hides both the end date and the
        ' separator label, so only the single start date is shown.
        If Not gFrmプリント範囲.txt日付To.Visible Then
            txt発注日End.Visible = False
            lbl発注日から.Visible = False
        End If
    End Sub

    Private Sub Detail_Format(ByVal sender As Object, ByVal e As System.EventArgs) Handles Detail.Format
        ' Both counters go up before the value is shown, so the first row after a reset gets 1.
        mintLineCnt = mintLineCnt + 1
        mintLineGyo = mintLineGyo + 1
        ' txtLINE is set on every Format, so the number reflects how many detail rows have been
        ' formatted since GroupHeader3 last printed.
        txtLINE.Value = mintLineGyo
    End Sub

    Private Sub GroupHeader3_AfterPrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader3.AfterPrint
        ' Resetting after the header prints, rather than before, makes the next group's first
        ' detail row start again at 1. For example, a group with three rows numbers them 1, 2, 3,
        ' and the next group's first row is 1.
        mintLineCnt = 0
        mintLineGyo = 0
    End Sub

    Private Sub GroupHeader3_BeforePrint(ByVal sender As Object, ByVal e As System.EventArgs) Handles GroupHeader3.BeforePrint
        ' txtPageTotal.Text has to convert to an integer here. Text that is not numeric makes
        ' CType raise an exception. A one-page group (total 1) hides the page number, the total
        ' and lblHifun. A group of two or more pages goes to the Else branch.
        If CType(txtPageTotal.Text, Integer) < 2 Then
            txtPageTotal.Visible = False
            txtPageNum.Visible = False
            lblHifun.Visible = False
        Else
            ' In groups of two or more pages, only the current page number and lblHifun are shown.
            ' The total box stays hidden in both branches.
            txtPageTotal.Visible = False
            txtPageNum.Visible = True
            lblHifun.Visible = True
        End If
    End Sub
End Class
