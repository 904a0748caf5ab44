''' <summary>
''' Shows a checklist with one row per SectionDataInfo, built from its display name and row count,
''' with every row checked at first. After the dialog closes, the caller reads SkippedGroups to get
''' the group flags of the unchecked rows, matched to rows by position through _groupFlags.
''' </summary>
Friend Class frmConfirmOverwrite

    Private _sections As List(Of SectionDataInfo)
    ''' <summary>
    ''' Index i matches _checkedList item i, so items must never be sorted or removed.
    ''' </summary>
    Private _groupFlags As New List(Of String)

    ''' <summary>
    ''' Returns list of group flags for sections that were UNCHECKED (should be skipped).
    ''' </summary>
    Public ReadOnly Property SkippedGroups As List(Of String)
        Get
            Dim skipped As New List(Of String)

            ' Items start checked, so an untouched dialog skips nothing.
            For i As Integer = 0 To _checkedList.Items.Count - 1
                If Not _checkedList.GetItemChecked(i) Then
                    skipped.Add(_groupFlags(i))
                End If
            Next

            Return skipped
        End Get
    End Property

    Public Sub New(sections As List(Of SectionDataInfo))
        MyBase.New()
        _sections = sections
        InitializeComponents()
    End Sub

    Private Sub InitializeComponents()
        Me.Text = "Sectiuni cu date existente"
        Me.Size = New Drawing.Size(480, 380)
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = Windows.Forms.FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.Font = New Drawing.Font("Segoe UI", 9.0!)

        ' Warning icon
        Dim pic As New Windows.Forms.PictureBox()
        pic.Image = SystemIcons.Warning.ToBitmap()
        pic.SizeMode = Windows.Forms.PictureBoxSizeMode.AutoSize
        pic.Location = New Drawing.Point(16, 16)
        Me.Controls.Add(pic)

        ' Title label
        Dim lblTitle As New Windows.Forms.Label()
        lblTitle.Text = "Urmatoarele sectiuni contin deja date in dosarul selectat." & Environment.NewLine &
                         "Selectati ce doriti sa suprascrieti:"
        lblTitle.Location = New Drawing.Point(56, 16)
        lblTitle.Size = New Drawing.Size(390, 40)
        lblTitle.AutoSize = False
        Me.Controls.Add(lblTitle)

        ' CheckedListBox
        _checkedList = New CheckedListBox()
        _checkedList.Location = New Drawing.Point(16, 68)
        _checkedList.Size = New Drawing.Size(430, 160)
        _checkedList.CheckOnClick = True
        _checkedList.Font = New Drawing.Font("Segoe UI", 9.5!)
        _checkedList.BorderStyle = Windows.Forms.BorderStyle.FixedSingle

        For Each sec In _sections
            Dim rowText As String = sec.RowCount.ToString("N0")
            Dim label As String = $"{sec.DisplayName} — {rowText} randuri"

            _checkedList.Items.Add(label, True)

            ' Store GroupFlag in the Tag-like way using a parallel list
            _groupFlags.Add(sec.GroupFlag)
        Next

        Me.Controls.Add(_checkedList)

        ' Info label
        Dim lblInfo As New Windows.Forms.Label()
        lblInfo.Text = "☑ = se suprascrie (datele existente vor fi sterse)" & Environment.NewLine &
                        "☐ = se pastreaza (sectiunea nu va fi procesata)"
        lblInfo.Location = New Drawing.Point(16, 238)
        lblInfo.Size = New Drawing.Size(430, 36)
        lblInfo.ForeColor = Drawing.Color.FromArgb(100, 100, 100)
        lblInfo.AutoSize = False
        Me.Controls.Add(lblInfo)

        ' Continua button
        Dim btnOK As New Windows.Forms.Button()
        btnOK.Text = "Continua"
        btnOK.Size = New Drawing.Size(100, 32)
        btnOK.Location = New Drawing.Point(245, 290)
        btnOK.DialogResult = Windows.Forms.DialogResult.OK
        Me.AcceptButton = btnOK
        Me.Controls.Add(btnOK)

        ' Anuleaza button
        Dim btnCancel As New Windows.Forms.Button()
        btnCancel.Text = "Anuleaza"
        btnCancel.Size = New Drawing.Size(100, 32)
        btnCancel.Location = New Drawing.Point(355, 290)
        btnCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.CancelButton = btnCancel
        Me.Controls.Add(btnCancel)
    End Sub

End Class
