''' <summary>
''' The grading scales page — the heart of the application. A list of the
''' clinical conditions sits beside the picture of the selected grade; a thumbnail
''' strip below gives one-click access to every grade of the selected condition.
''' </summary>
Public Class GradingPage
    Inherits PageBase

    Private ReadOnly _list As New ConditionList
    Private ReadOnly _picture As New GradePicture
    Private ReadOnly _strip As New TableLayoutPanel
    Private ReadOnly _thumbs As New List(Of GradeThumb)
    Private ReadOnly _stripHost As New Panel
    Private _conditionIndex As Integer
    Private _grade As Integer
    ''' <summary>
    ''' Set while SetSelection moves the list's selection, so the list's SelectedIndexChanged
    ''' handler does not call SetSelection again.
    ''' </summary>
    Private _syncing As Boolean

    Public Event SelectionChanged As EventHandler
    Public Event FullScreenRequested As EventHandler

    Public Sub New()
        Me.Title = Lang.Tr("Grading scales")
        Me.Subtitle = Lang.Tr("Lanvimex scales for contact lens complications")
        Me.HelpTopic = "scales"

        With AddHeaderButton(Lang.Tr("Full screen"), ButtonKind.Primary, ChrW(&HE8FF))
            ' This button and a double-click on the picture both raise FullScreenRequested.
            AddHandler .Click, Sub() RaiseEvent FullScreenRequested(Me, EventArgs.Empty)
        End With

        ' Condition list on the left.
        Dim card As New Card() With {.Dock = DockStyle.Left, .Width = 320, .Padding = New Padding(10, 12, 10, 10)}
        Dim heading As Label = Theme.MakeSectionLabel(Lang.Tr("Scales"))
        heading.Dock = DockStyle.Top
        heading.ForeColor = Brand.Accent()
        heading.Padding = New Padding(6, 0, 0, 8)

        _list.Dock = DockStyle.Fill
        For Each item In Conditions.All
            _list.Items.Add(item)
        Next
        AddHandler _list.SelectedIndexChanged, Sub()
                                                   If _syncing Then Return
                                                   If _list.SelectedIndex >= 0 Then SetSelection(_list.SelectedIndex, _grade)
                                               End Sub

        ' WinForms docks the controls added later first. Adding the list before the heading lets
        ' the top-docked heading claim its strip before the list fills the rest.
        card.Controls.Add(_list)
        card.Controls.Add(heading)

        Dim gap As New Panel With {.Dock = DockStyle.Left, .Width = 16, .BackColor = Theme.Canvas}

        ' Picture and thumbnail strip.
        Dim stage As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.Canvas}

        Dim pictureCard As New Card() With {.Dock = DockStyle.Fill, .Padding = New Padding(1)}
        _picture.Dock = DockStyle.Fill
        ' A wheel step adds to the current grade. SetSelection clamps the result, so stepping past
        ' either end changes nothing.
        AddHandler _picture.GradeStep, Sub(s, delta) SetSelection(_conditionIndex, _grade + delta)
        AddHandler _picture.DoubleClick, Sub() RaiseEvent FullScreenRequested(Me, EventArgs.Empty)
        pictureCard.Controls.Add(_picture)

        _stripHost.Dock = DockStyle.Bottom
        _stripHost.Height = 176
        _stripHost.BackColor = Theme.Canvas
        _stripHost.Padding = New Padding(0, 14, 0, 0)

        With _strip
            .Dock = DockStyle.Fill
            .ColumnCount = 5
            .RowCount = 1
        End With

        _strip.BackColor = Theme.Canvas
        _strip.Margin = New Padding(0)
        _strip.Padding = New Padding(0)

        For g As Integer = 0 To Conditions.MaxGrade
            _strip.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
            Dim thumb As New GradeThumb(g) With {.Dock = DockStyle.Fill,
                                                  .Margin = New Padding(If(g = 0, 0, 6), 0, If(g = Conditions.MaxGrade, 0, 6), 0)}
            ' Reads the grade from the sender rather than the loop variable, and keeps the current
            ' condition.
            AddHandler thumb.Click, Sub(s, e) SetSelection(_conditionIndex, CType(s, GradeThumb).Grade)
            _thumbs.Add(thumb)
            _strip.Controls.Add(thumb, g, 0)
        Next

        _stripHost.Controls.Add(_strip)
        _stripHost.Visible = Program.Settings.ShowGradeStrip

        stage.Controls.Add(pictureCard)
        stage.Controls.Add(_stripHost)
        ' With the controls added in this order, docking lays out the left card first, then the
        ' gap to its right, and then the stage fills what is left.
        Content.Controls.Add(stage)
        Content.Controls.Add(gap)
        Content.Controls.Add(card)

        ' Restore the last scale when asked; select the first grade of the first
        ' condition on a fresh launch.
        Dim index As Integer = 0
        Dim startGrade As Integer = 0
        ' The saved scale is restored when the setting asks for it or when resume state exists. A
        ' negative index from IndexOfCode is raised to 0, so an unknown saved code falls back to
        ' the first condition.
        If Program.Settings.RememberLastScale OrElse Program.ResumeState.HasValue Then
            index = Math.Max(0, Conditions.IndexOfCode(Program.Settings.LastCondition))
            startGrade = Program.Settings.LastGrade
        End If
        ' force is needed because the fields already hold 0 and 0. Without it, a start at
        ' condition 0, grade 0 would return early, and the list, picture and thumbnails would
        ' never be filled.
        SetSelection(index, startGrade, force:=True)
    End Sub

    ' ---- Presented condition and grade ------------------------------------------

    Public ReadOnly Property Condition As Condition
        Get
            Return Conditions.All(_conditionIndex)
        End Get
    End Property

    Public ReadOnly Property ConditionIndex As Integer
        Get
            Return _conditionIndex
        End Get
    End Property

    Public ReadOnly Property Grade As Integer
        Get
            Return _grade
        End Get
    End Property

    Public Sub SetSelection(conditionIndex As Integer, grade As Integer, Optional force As Boolean = False)
        ' Both inputs are clamped first: the condition to 0..Count-1 and the grade to 0..MaxGrade.
        ' For example, Up on the first condition asks for -1, which becomes 0; if MaxGrade is 4, a
        ' request for grade 7 becomes 4.
        conditionIndex = Math.Max(0, Math.Min(Conditions.All.Count - 1, conditionIndex))
        grade = Math.Max(0, Math.Min(Conditions.MaxGrade, grade))

        ' After clamping, a request for what is already shown does nothing, which makes key
        ' presses at a boundary harmless.
        If Not force AndAlso conditionIndex = _conditionIndex AndAlso grade = _grade Then
            Return
        End If

        ' Thumbnail images are reloaded only when the condition changes or on force. A grade-only
        ' change just moves the selection outline.
        Dim conditionChanged As Boolean = (force OrElse conditionIndex <> _conditionIndex)
        _conditionIndex = conditionIndex
        _grade = grade

        _syncing = True
        ' Finally resets _syncing even if setting SelectedIndex throws. Otherwise every later list
        ' click would be ignored.
        Try
            If _list.SelectedIndex <> conditionIndex Then _list.SelectedIndex = conditionIndex
        Finally
            _syncing = False
        End Try

        Dim c As Condition = Condition

        _picture.SetPicture(Conditions.Picture(c, grade), c.Name, grade)

        If conditionChanged Then
            For Each thumb As GradeThumb In _thumbs
                thumb.Picture = Conditions.Picture(c, thumb.Grade)
            Next
        End If
        For Each thumb As GradeThumb In _thumbs
            thumb.Selected = (thumb.Grade = grade)
        Next

        Program.Settings.LastCondition = c.Code
        Program.Settings.LastGrade = grade

        ' Raised after every change that takes effect. The forced call in the constructor also
        ' raises it, but no outside handler can be attached yet at that point.
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ' ---- Settings ----------------------------------------------------------------

    Public Sub ApplySettings()
        _stripHost.Visible = Program.Settings.ShowGradeStrip
    End Sub

    Public Overrides Sub OnShownPage()
        MyBase.OnShownPage()
        _list.Focus()
    End Sub

    ' ---- Keyboard interaction a grading tool expects -----------------------------
    '   Up/Down  → previous / next condition
    '   Left/Right → previous / next grade
    '   Home/End, 0-4 → jump to grade

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' ProcessCmdKey runs before the focused list handles the key, so these shortcuts take
        ' priority over the list's own arrow keys, and returning True consumes the key. keyData
        ' includes modifiers, so a combination such as Shift+Up falls through to the base.
        Select Case keyData
            Case Keys.Up
                SetSelection(_conditionIndex - 1, _grade)
                Return True
            Case Keys.Down
                SetSelection(_conditionIndex + 1, _grade)
                Return True
            Case Keys.Left
                SetSelection(_conditionIndex, _grade - 1)
                Return True
            Case Keys.Right
                SetSelection(_conditionIndex, _grade + 1)
                Return True
            Case Keys.Home
                SetSelection(_conditionIndex, 0)
                Return True
            Case Keys.End
                SetSelection(_conditionIndex, Conditions.MaxGrade)
                Return True
            ' Digit keys jump straight to a grade, and SetSelection clamps any digit above
            ' MaxGrade.
            Case Keys.D0, Keys.NumPad0
                SetSelection(_conditionIndex, 0)
                Return True
            Case Keys.D1, Keys.NumPad1
                SetSelection(_conditionIndex, 1)
                Return True
            Case Keys.D2, Keys.NumPad2
                SetSelection(_conditionIndex, 2)
                Return True
            Case Keys.D3, Keys.NumPad3
                SetSelection(_conditionIndex, 3)
                Return True
            Case Keys.D4, Keys.NumPad4
                SetSelection(_conditionIndex, 4)
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
