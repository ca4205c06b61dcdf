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
        Friend Function At(dx!, dy!) As ARControl
            At = MemberwiseClone()
            At.X += dx : At.Y += dy
        End Function
    End Class
    Public Class Label : Inherits ARControl : End Class
    Public Class Shape : Inherits ARControl : End Class
    Public Class Line : Inherits ARControl : End Class
    Public Class TextBox : Inherits ARControl
        Public DataField, SummaryGroup, OutputFormat As String, MultiLine As Boolean = True, SummaryType As SummaryType, SummaryRunning As SummaryRunning
        Friend Acc As Decimal
        Private v As Object
        Public Property Value As Object
            Get
                Return v
            End Get
            Set(x As Object)
                v = x
                Text = If(x Is Nothing OrElse IsDBNull(x), "", If(OutputFormat > "" AndAlso IsNumeric(x), Format(x, OutputFormat), CStr(x)))
            End Set
        End Property
    End Class

    Public Class Section
        Public Name As String, Height As Single, CanGrow As Boolean = True, KeepTogether As Boolean
        Public ReadOnly Controls As New List(Of ARControl)
        Public Event Format As EventHandler
        Public Event BeforePrint As EventHandler
        Public Event AfterPrint As EventHandler
        Friend Sub Fire(k%)
            If k = 0 Then RaiseEvent Format(Me, EventArgs.Empty)
            If k = 1 Then RaiseEvent BeforePrint(Me, EventArgs.Empty)
            If k = 2 Then RaiseEvent AfterPrint(Me, EventArgs.Empty)
        End Sub
    End Class
    Public Class ReportHeader : Inherits Section : End Class
    Public Class PageHeader : Inherits Section : End Class
    Public Class Detail : Inherits Section : End Class
    Public Class GroupFooter : Inherits Section : End Class
    Public Class PageFooter : Inherits Section : End Class
    Public Class ReportFooter : Inherits Section : End Class
    Public Class GroupHeader : Inherits Section
        Public DataField As String, GroupKeepTogether As GroupKeepTogether, NewPage As NewPage, RepeatStyle As RepeatStyle
    End Class

    Public Class ActiveReport
        Public DataSource As Object
        Public ReadOnly Document As New Document.Document
        Public Event DataInitialize As EventHandler
        Const M = 0.4F
        Private ReadOnly S As New List(Of Section)
        Private G As List(Of GroupHeader), F As List(Of GroupFooter), sm As List(Of TextBox), tot() As List(Of Integer)
        Private inst(), pc(), pg, tp As Integer, y, lim As Single, D, empty, nx As Boolean, last As DataRow

        Public ReadOnly Property Sections(name As String) As Section
            Get
                Return S.Find(Function(x) x.Name = name)
            End Get
        End Property

        ' Layout lines: "Type Name numbers.. Field=Value.. [Text=rest of line]"; a Section type starts a
        ' section (number: Height), a control type adds to it (numbers: X Y W H). "#" starts a comment.
        Public Sub LoadLayout(t As Type, resourceName As String)
            For Each l In New IO.StreamReader(t.Assembly.GetManifestResourceStream(resourceName)).ReadToEnd().Split(ChrW(10))
                Dim i = l.IndexOf(" Text="), n = 0, tx As String = Nothing
                If i > 0 Then tx = l.Substring(i + 6).TrimEnd() : l = l.Remove(i)
                Dim a = l.Split({" "c, ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
                If a.Length < 2 OrElse a(0).StartsWith("#") Then Continue For
                Dim o = Activator.CreateInstance(GetType(Section).Assembly.GetType("DataDynamics.ActiveReports." & a(0)))
                o.Name = a(1)
                If TypeOf o Is Section Then S.Add(o) Else S(S.Count - 1).Controls.Add(o) : o.Text = tx
                For Each k In a.Skip(2)
                    Dim p = k.Split("="c)
                    If p.Length = 1 Then p = {If(TypeOf o Is Section, "Height", "XYWH"(n).ToString), k} : n += 1
                    Dim f = o.GetType().GetField(p(0))
                    f.SetValue(o, If(f.FieldType.IsEnum, [Enum].Parse(f.FieldType, p(1)), Convert.ChangeType(p(1), f.FieldType, Globalization.CultureInfo.InvariantCulture)))
                Next
            Next
        End Sub

        Public Sub Run(Optional syncDocument As Boolean = False)
            RaiseEvent DataInitialize(Me, EventArgs.Empty)
            G = S.OfType(Of GroupHeader).ToList
            F = S.OfType(Of GroupFooter).Reverse.ToList
            sm = S.SelectMany(Function(x) x.Controls).OfType(Of TextBox).Where(Function(x) x.SummaryType <> SummaryType.None).ToList
            lim = Document.H - M - Sec(Of PageFooter).Height
            ReDim tot(G.Count - 1)
            For i = 0 To G.Count - 1 : tot(i) = New List(Of Integer) : Next
            Walk(False)
            tp = pg
            Document.Pages.Clear()
            Walk(True)
        End Sub

        Private Function Sec(Of T As Section)() As Section
            Return S.OfType(Of T).FirstOrDefault
        End Function

        ' One pass over the rows; the first (D False) only paginates to learn the page counts.
        Private Sub Walk(draw As Boolean)
            D = draw : pg = 0 : last = Nothing
            ReDim inst(G.Count - 1), pc(G.Count - 1)
            For i = 0 To G.Count - 1 : inst(i) = -1 : Next
            NewPg()
            Prt(Sec(Of ReportHeader), Nothing)
            For Each r As DataRow In CType(DataSource, DataTable).Rows
                Dim b = G.Count
                For i = G.Count - 1 To 0 Step -1
                    If last Is Nothing OrElse G(i).DataField > "" AndAlso Not Equals(r(G(i).DataField), last(G(i).DataField)) Then b = i
                Next
                Close(b)
                For i = b To G.Count - 1
                    If (G(i).NewPage And NewPage.Before) <> 0 Then nx = True
                    Fit(G(i).Height)
                    inst(i) += 1 : pc(i) = 1
                    For Each t In sm
                        If t.SummaryGroup = G(i).Name Then t.Acc = 0
                    Next
                    Prt(G(i), r)
                Next
                For Each t In sm.Where(Function(x) x.SummaryType <> SummaryType.PageCount AndAlso x.DataField > "")
                    t.Acc += CDec(Val(r(t.DataField).ToString))
                Next
                last = r
                Prt(Sec(Of Detail), r)
            Next
            Close(0)
            Prt(Sec(Of ReportFooter), last)
            EndPg()
        End Sub

        Private Sub Close(b%)
            For i = G.Count - 1 To b Step -1
                If pc(i) = 0 Then Continue For
                Prt(F(i), last)
                If Not D Then tot(i).Add(pc(i))
                pc(i) = 0
                If (G(i).NewPage And NewPage.After) <> 0 Then nx = True
            Next
        End Sub

        Private Sub Fit(h!)
            If h = 0 Then Return
            If (nx OrElse y + h > lim) AndAlso Not empty Then EndPg() : NewPg()
            nx = False
        End Sub

        Private Sub EndPg()
            y = lim
            Prt(Sec(Of PageFooter), last, False)
        End Sub

        Private Sub NewPg()
            pg += 1 : nx = False : y = M
            If D Then Document.Pages.Add(New Page)
            For i = 0 To G.Count - 1
                If pc(i) > 0 Then pc(i) += 1
            Next
            Prt(Sec(Of PageHeader), last, False)
            empty = True
            For i = 0 To G.Count - 1
                If pc(i) > 0 AndAlso G(i).RepeatStyle <> RepeatStyle.None AndAlso G(i).RepeatStyle <> RepeatStyle.OnColumn Then Prt(G(i), last)
            Next
        End Sub

        Private Sub Prt(s As Section, r As DataRow, Optional fx As Boolean = True)
            If s Is Nothing Then Return
            If fx Then Fit(s.Height)
            If D Then
                For Each t In s.Controls.OfType(Of TextBox)
                    Dim i = G.FindIndex(Function(x) x.Name = t.SummaryGroup)
                    If t.SummaryType = SummaryType.PageCount Then
                        t.Value = If(t.SummaryRunning = SummaryRunning.None, If(i < 0, tp, tot(i)(inst(i))), If(i < 0, pg, pc(i)))
                    ElseIf t.SummaryType <> SummaryType.None Then
                        t.Value = t.Acc
                    ElseIf t.DataField > "" AndAlso r IsNot Nothing AndAlso r.Table.Columns.Contains(t.DataField) Then
                        t.Value = r(t.DataField)
                    End If
                Next
                s.Fire(0) : s.Fire(1)
                For Each c In s.Controls
                    If c.Visible AndAlso (c.Text > "" OrElse TypeOf c Is Line OrElse TypeOf c Is Shape) Then Document.Pages(pg - 1).Items.Add(c.At(M, y))
                Next
            End If
            y += s.Height
            If fx AndAlso s.Height > 0 Then empty = False
            If D Then s.Fire(2)
        End Sub
    End Class
End Namespace
