' Asks what a just-made count represents, offering earlier names in a free-text combo box. It lets
' the user add the new number to an existing count of the same name on the current page. Each
' change of the name text or selection runs UpdateMergeOption, which looks the trimmed name up in
' the page's counts and shows a merge option with the resulting sum only on a match. The caller
' reads CountName and MergeWithExisting after OK.
Partial Public Class CountNameForm

    ' Map of onderdeel -> aantal op *deze* pagina.
    Private ReadOnly _onPage As Dictionary(Of String, Integer)
    Private ReadOnly _countValue As Integer
    ''' <summary>
    ''' Set together with the checkbox's visibility and read instead of chkMerge.Visible, which
    ''' reports False whenever the form itself is not shown.
    ''' </summary>
    Private _mergeOffered As Boolean

    ''' <summary>De gekozen naam, zonder spaties aan begin en eind.</summary>
    Public ReadOnly Property CountName As String
        Get
            Return If(cboName.Text, "").Trim()
        End Get
    End Property

    ''' <summary>True wanneer de optie aangevinkt is om de nieuwe waarde
    ''' op te tellen bij een bestaande telling onder dezelfde naam.</summary>
    Public ReadOnly Property MergeWithExisting As Boolean
        Get
            ' A checked box only counts while a matching name has offered the merge; chkMerge
            ' starts checked but hidden.
            Return _mergeOffered AndAlso chkMerge.Checked
        End Get
    End Property

    Public Sub New(ByVal countValue As Integer,
                   ByVal knownNames As IEnumerable(Of String),
                   ByVal onPage As Dictionary(Of String, Integer),
                   Optional ByVal baseFont As Font = Nothing)

        If baseFont IsNot Nothing Then
            Me.Font = baseFont
        End If
        _countValue = countValue
        ' Without a map, an empty case-insensitive one is used; with a map, that map's own
        ' comparer decides whether names match.
        _onPage = If(onPage, New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase))
        Text = Localization.Pick("Count", "Telling")

        Dim itemSpacing = Math.Max(4, Font.Height \ 3)

        DialogStyle.SetupDialogWindow(Me)

        cboName.DropDownStyle = ComboBoxStyle.DropDown
        cboName.Width = TextRenderer.MeasureText(New String("x"c, 30), Font).Width
        cboName.AutoCompleteMode = AutoCompleteMode.None
        If knownNames IsNot Nothing Then
            For Each n In knownNames
                cboName.Items.Add(n)
            Next
        End If

        chkMerge.AutoSize = True
        chkMerge.Checked = True
        chkMerge.Visible = False
        chkMerge.Margin = New Padding(0, itemSpacing, 0, 0)

        ' Both events are handled so that typing a name and picking one from the list each refresh
        ' the merge option.
        AddHandler cboName.TextChanged, AddressOf UpdateMergeOption
        AddHandler cboName.SelectedIndexChanged, AddressOf UpdateMergeOption

        Dim content = DialogStyle.CreateFieldTable(1)
        content.Controls.Add(New Label With {
            .AutoSize = True,
            .Text = Localization.Pick("Counted: ", "Geteld: ") & countValue.ToString() & Environment.NewLine &
                Localization.Pick("What did you count? (e.g. Sprinkler)", "Wat heeft u geteld? (bijv. Sproeier)"),
            .Margin = New Padding(0, 0, 0, itemSpacing * 2)
        }, 0, 0)
        content.Controls.Add(cboName, 0, 1)
        content.Controls.Add(chkMerge, 0, 2)

        btnAction.Text = "OK"
        AddHandler btnAction.Click, Sub()
                                        DialogResult = DialogResult.OK
                                        Close()
                                    End Sub

        Controls.Add(DialogStyle.CreateRoot(
            DialogStyle.CreateContent(content, itemSpacing),
            DialogStyle.CreateFooter(Me, btnAction, btnCancel, itemSpacing)))

        AcceptButton = btnAction
        CancelButton = btnCancel
        ActiveControl = cboName
    End Sub

    Private Sub UpdateMergeOption()
        Dim existing As Integer = 0
        Dim name = CountName
        ' Empty names are never looked up. Example: with "Sprinkler" mapped to 4 and a count of 3,
        ' the box reads "... "Sprinkler" (4 + 3 = 7)".
        If name <> "" AndAlso _onPage.TryGetValue(name, existing) Then
            chkMerge.Text = Localization.Pick("Add to the existing count """, "Optellen bij de bestaande telling """) &
                            name & """ (" & existing.ToString() & " + " & _countValue.ToString() & " = " & (existing + _countValue).ToString() & ")"
            chkMerge.Visible = True
            _mergeOffered = True
        Else
            chkMerge.Visible = False
            _mergeOffered = False
        End If
    End Sub
End Class
