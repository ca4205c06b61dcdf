' Stand-in for the commercial report engine (ActiveReports): layout file, sections, controls and the run.
Imports DataDynamics.ActiveReports.Document

Namespace DataDynamics.ActiveReports
    Public Enum GroupKeepTogether
        None
        All
        FirstDetail
    End Enum
    Public Enum NewPage
        None
        Before
        After
        BeforeAfter
    End Enum
    Public Enum RepeatStyle
        None
        OnPage
        OnColumn
        All
        OnPageIncludeNoDetail
    End Enum
    Public Enum SummaryRunning
        None
        Group
        All
    End Enum
    ' SubTotal: sum of DataField over the SummaryGroup group; GrandTotal: over the report.
    Public Enum SummaryType
        None
        GrandTotal
        SubTotal
        PageCount
        PageTotal
    End Enum

    ' X, Y, W, H in inches (a Line runs from X,Y to X+W,Y+H); Align 0 left, 1 center, 2 right.
    Public Class ARControl
        Public Name, Text As String, X, Y, W, H As Single, Size As Single = 9, Bold As Boolean, Align As Integer, Visible As Boolean = True
        Friend Function At(offsetX As Single, offsetY As Single) As ARControl
            At = MemberwiseClone()
            At.X += offsetX : At.Y += offsetY
        End Function
    End Class
    Public Class Label : Inherits ARControl : End Class
    Public Class Shape : Inherits ARControl : End Class
    Public Class Line : Inherits ARControl : End Class
    Public Class TextBox : Inherits ARControl
        Public DataField, SummaryGroup, OutputFormat As String, MultiLine As Boolean = True, SummaryType As SummaryType, SummaryRunning As SummaryRunning
        Friend Acc As Decimal
        Private storedValue As Object
        Public Property Value As Object
            Get
                Return storedValue
            End Get
            Set(newValue As Object)
                storedValue = newValue
                Text = If(newValue Is Nothing OrElse IsDBNull(newValue), "", If(OutputFormat > "" AndAlso IsNumeric(newValue), Format(newValue, OutputFormat), CStr(newValue)))
            End Set
        End Property
    End Class

    Public Class Section
        ''' <summary>
        ''' CanGrow and KeepTogether are never read here, so a section always takes exactly its
        ''' Height. ActiveReports grows a CanGrow section to fit its content.
        ''' </summary>
        Public Name As String, Height As Single, CanGrow As Boolean = True, KeepTogether As Boolean
        Public ReadOnly Controls As New List(Of ARControl)
        Public Event Format As EventHandler
        Public Event BeforePrint As EventHandler
        Public Event AfterPrint As EventHandler
        Friend Sub Fire(stage As Integer)
            If stage = 0 Then RaiseEvent Format(Me, EventArgs.Empty)
            If stage = 1 Then RaiseEvent BeforePrint(Me, EventArgs.Empty)
            If stage = 2 Then RaiseEvent AfterPrint(Me, EventArgs.Empty)
        End Sub
    End Class
    Public Class ReportHeader : Inherits Section : End Class
    Public Class PageHeader : Inherits Section : End Class
    Public Class Detail : Inherits Section : End Class
    Public Class GroupFooter : Inherits Section : End Class
    Public Class PageFooter : Inherits Section : End Class
    Public Class ReportFooter : Inherits Section : End Class
    Public Class GroupHeader : Inherits Section
        ''' <summary>
        ''' GroupKeepTogether is never read here, unlike ActiveReports, which uses it to keep a
        ''' group together on one page.
        ''' </summary>
        Public DataField As String, GroupKeepTogether As GroupKeepTogether, NewPage As NewPage, RepeatStyle As RepeatStyle
    End Class

    Public Class ActiveReport
        ''' <summary>
        ''' Run casts this to DataTable, so only a DataTable works here. ActiveReports also binds to
        ''' other sources, such as a DataView.
        ''' </summary>
        Public DataSource As Object
        Public ReadOnly Document As New Document.Document
        Public Event DataInitialize As EventHandler
        Const pageMargin = 0.4F
        Private ReadOnly sectionList As New List(Of Section)
        Private groupHeaders As List(Of GroupHeader), groupFooters As List(Of GroupFooter), summaryBoxes As List(Of TextBox), groupPageTotals() As List(Of Integer)
        Private groupInstance(), groupPageCounts(), pageNumber, totalPages As Integer, cursorY, bottomLimit As Single, drawing, pageEmpty, breakBefore As Boolean, lastRow As DataRow

        Public ReadOnly Property Sections(name As String) As Section
            Get
                Return sectionList.Find(Function(section) section.Name = name)
            End Get
        End Property

        ' Layout lines: "Type Name numbers.. Field=Value.. [Text=rest of line]"; a Section type starts a
        ' section (number: Height), a control type adds to it (numbers: X Y W H). "#" starts a comment.
        Public Sub LoadLayout(reportType As Type, resourceName As String)
            For Each layoutLine In New IO.StreamReader(reportType.Assembly.GetManifestResourceStream(resourceName)).ReadToEnd().Split(ChrW(10))
                Dim textStart = layoutLine.IndexOf(" Text="), numberCount = 0, controlText As String = Nothing
                If textStart > 0 Then controlText = layoutLine.Substring(textStart + 6).TrimEnd() : layoutLine = layoutLine.Remove(textStart)
                Dim words = layoutLine.Split({" "c, ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length < 2 OrElse words(0).StartsWith("#") Then Continue For
                Dim item = Activator.CreateInstance(GetType(Section).Assembly.GetType("DataDynamics.ActiveReports." & words(0)))
                item.Name = words(1)
                If TypeOf item Is Section Then sectionList.Add(item) Else sectionList(sectionList.Count - 1).Controls.Add(item) : item.Text = controlText
                For Each word In words.Skip(2)
                    Dim setting = word.Split("="c)
                    If setting.Length = 1 Then setting = {If(TypeOf item Is Section, "Height", "XYWH"(numberCount).ToString), word} : numberCount += 1
                    Dim field = item.GetType().GetField(setting(0))
                    field.SetValue(item, If(field.FieldType.IsEnum, [Enum].Parse(field.FieldType, setting(1)), Convert.ChangeType(setting(1), field.FieldType, Globalization.CultureInfo.InvariantCulture)))
                Next
            Next
        End Sub

        Public Sub Run(Optional syncDocument As Boolean = False)
            RaiseEvent DataInitialize(Me, EventArgs.Empty)
            groupHeaders = sectionList.OfType(Of GroupHeader).ToList
            groupFooters = sectionList.OfType(Of GroupFooter).Reverse.ToList
            summaryBoxes = sectionList.SelectMany(Function(section) section.Controls).OfType(Of TextBox).Where(Function(box) box.SummaryType <> SummaryType.None).ToList
            bottomLimit = Document.H - pageMargin - FirstSection(Of PageFooter).Height
            ReDim groupPageTotals(groupHeaders.Count - 1)
            For groupIndex = 0 To groupHeaders.Count - 1 : groupPageTotals(groupIndex) = New List(Of Integer) : Next
            RunPass(False)
            totalPages = pageNumber
            Document.Pages.Clear()
            RunPass(True)
        End Sub

        Private Function FirstSection(Of T As Section)() As Section
            Return sectionList.OfType(Of T).FirstOrDefault
        End Function

        ' One pass over the rows; the first (drawing False) only paginates to learn the page counts.
        Private Sub RunPass(draw As Boolean)
            drawing = draw : pageNumber = 0 : lastRow = Nothing
            ReDim groupInstance(groupHeaders.Count - 1), groupPageCounts(groupHeaders.Count - 1)
            For groupIndex = 0 To groupHeaders.Count - 1 : groupInstance(groupIndex) = -1 : Next
            StartPage()
            PrintSection(FirstSection(Of ReportHeader), Nothing)
            For Each row As DataRow In CType(DataSource, DataTable).Rows
                Dim firstChanged = groupHeaders.Count
                For groupIndex = groupHeaders.Count - 1 To 0 Step -1
                    If lastRow Is Nothing OrElse groupHeaders(groupIndex).DataField > "" AndAlso Not Equals(row(groupHeaders(groupIndex).DataField), lastRow(groupHeaders(groupIndex).DataField)) Then firstChanged = groupIndex
                Next
                CloseGroups(firstChanged)
                For groupIndex = firstChanged To groupHeaders.Count - 1
                    If (groupHeaders(groupIndex).NewPage And NewPage.Before) <> 0 Then breakBefore = True
                    FitOnPage(groupHeaders(groupIndex).Height)
                    groupInstance(groupIndex) += 1 : groupPageCounts(groupIndex) = 1
                    For Each summaryBox In summaryBoxes
                        ' Acc is reset only when the group named in SummaryGroup starts, never at
                        ' a page break. A PageTotal box therefore sums across pages, unlike
                        ' ActiveReports, where a page total covers only the current page.
                        If summaryBox.SummaryGroup = groupHeaders(groupIndex).Name Then summaryBox.Acc = 0
                    Next
                    PrintSection(groupHeaders(groupIndex), row)
                Next
                For Each summaryBox In summaryBoxes.Where(Function(box) box.SummaryType <> SummaryType.PageCount AndAlso box.DataField > "")
                    summaryBox.Acc += CDec(Val(row(summaryBox.DataField).ToString))
                Next
                lastRow = row
                PrintSection(FirstSection(Of Detail), row)
            Next
            CloseGroups(0)
            PrintSection(FirstSection(Of ReportFooter), lastRow)
            EndPage()
        End Sub

        Private Sub CloseGroups(firstGroup As Integer)
            For groupIndex = groupHeaders.Count - 1 To firstGroup Step -1
                If groupPageCounts(groupIndex) = 0 Then Continue For
                PrintSection(groupFooters(groupIndex), lastRow)
                If Not drawing Then groupPageTotals(groupIndex).Add(groupPageCounts(groupIndex))
                groupPageCounts(groupIndex) = 0
                If (groupHeaders(groupIndex).NewPage And NewPage.After) <> 0 Then breakBefore = True
            Next
        End Sub

        Private Sub FitOnPage(height As Single)
            If height = 0 Then Return
            If (breakBefore OrElse cursorY + height > bottomLimit) AndAlso Not pageEmpty Then EndPage() : StartPage()
            breakBefore = False
        End Sub

        Private Sub EndPage()
            cursorY = bottomLimit
            PrintSection(FirstSection(Of PageFooter), lastRow, False)
        End Sub

        Private Sub StartPage()
            pageNumber += 1 : breakBefore = False : cursorY = pageMargin
            If drawing Then Document.Pages.Add(New Page)
            For groupIndex = 0 To groupHeaders.Count - 1
                If groupPageCounts(groupIndex) > 0 Then groupPageCounts(groupIndex) += 1
            Next
            PrintSection(FirstSection(Of PageHeader), lastRow, False)
            pageEmpty = True
            For groupIndex = 0 To groupHeaders.Count - 1
                If groupPageCounts(groupIndex) > 0 AndAlso groupHeaders(groupIndex).RepeatStyle <> RepeatStyle.None AndAlso groupHeaders(groupIndex).RepeatStyle <> RepeatStyle.OnColumn Then PrintSection(groupHeaders(groupIndex), lastRow)
            Next
        End Sub

        Private Sub PrintSection(section As Section, row As DataRow, Optional bodySection As Boolean = True)
            If section Is Nothing Then Return
            If bodySection Then FitOnPage(section.Height)
            If drawing Then
                For Each box In section.Controls.OfType(Of TextBox)
                    Dim groupIndex = groupHeaders.FindIndex(Function(header) header.Name = box.SummaryGroup)
                    If box.SummaryType = SummaryType.PageCount Then
                        box.Value = If(box.SummaryRunning = SummaryRunning.None, If(groupIndex < 0, totalPages, groupPageTotals(groupIndex)(groupInstance(groupIndex))), If(groupIndex < 0, pageNumber, groupPageCounts(groupIndex)))
                    ElseIf box.SummaryType <> SummaryType.None Then
                        box.Value = box.Acc
                    ElseIf box.DataField > "" AndAlso row IsNot Nothing AndAlso row.Table.Columns.Contains(box.DataField) Then
                        box.Value = row(box.DataField)
                    End If
                Next
                section.Fire(0) : section.Fire(1)
                For Each control In section.Controls
                    If control.Visible AndAlso (control.Text > "" OrElse TypeOf control Is Line OrElse TypeOf control Is Shape) Then Document.Pages(pageNumber - 1).Items.Add(control.At(pageMargin, cursorY))
                Next
            End If
            cursorY += section.Height
            If bodySection AndAlso section.Height > 0 Then pageEmpty = False
            If drawing Then section.Fire(2)
        End Sub
    End Class
End Namespace
