Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' Shows the decks passed in as a checklist and returns choices rather than importing anything
''' itself. After ShowDialog returns OK, the caller reads SelectedDecks and MakeBackup.
''' </summary>
Public Class ImportDialog
    Inherits Form

    Private lv As ListView
    Private chkBackup As CheckBox
    Private decks As List(Of Deck)

    Public Sub New(found As List(Of Deck))
        decks = found
        DialogHelpers.StyleDialog(Me, "Import decks from MTG Arena", 640, 470)

        Dim hdr = Theme.MakeLabel("Found " & found.Count & " deck(s) in your MTG Arena log. Choose what to bring into your library:", False, Theme.FontBold)
        hdr.Location = New Point(16, 14)
        Dim hdr2 = Theme.MakeLabel("New and changed decks are ticked. Your notes and favorites on existing decks are kept.", True)
        hdr2.Location = New Point(16, 38)

        lv = New ListView()
        lv.Location = New Point(16, 66)
        lv.Size = New Size(608, 296)
        lv.View = View.Details
        lv.CheckBoxes = True
        lv.FullRowSelect = True
        lv.HideSelection = False
        lv.BorderStyle = BorderStyle.FixedSingle
        lv.BackColor = Theme.BgPanelAlt
        lv.ForeColor = Theme.TextMain
        ' With OwnerDraw on, only the column headers are painted by hand. The DrawItem and
        ' DrawSubItem handlers below set DrawDefault so rows and checkboxes still use standard
        ' drawing. Without those two handlers the rows would not be painted at all.
        lv.OwnerDraw = True
        lv.Columns.Add("Deck", 290)
        lv.Columns.Add("Format", 110)
        lv.Columns.Add("Cards", 70)
        lv.Columns.Add("Status", 110)
        AddHandler lv.DrawColumnHeader,
            Sub(s, e)
                Using b = New SolidBrush(Theme.BgRaised)
                    e.Graphics.FillRectangle(b, e.Bounds)
                End Using
                ' Header text is inset 6 pixels from the left edge of the header cell and centred
                ' vertically within it.
                Theme.Txt(e.Graphics, e.Header.Text, Theme.FontSmallBold, Theme.TextDim,
                          New RectangleF(e.Bounds.X + 6, e.Bounds.Y, e.Bounds.Width - 6, e.Bounds.Height),
                          StringAlignment.Near, StringAlignment.Center, False)
            End Sub
        AddHandler lv.DrawItem, Sub(s, e) e.DrawDefault = True
        AddHandler lv.DrawSubItem, Sub(s, e) e.DrawDefault = True

        For Each d In found
            ' The status string from DeckStore.Status sets both the initial tick and the row
            ' colour. "New" gets Theme.Good and "Changed" gets Theme.Warn, and any other value is
            ' dim. Every status except exactly "Unchanged" starts ticked, including unexpected
            ' strings.
            Dim st = DeckStore.Status(d)
            Dim it As New ListViewItem(d.Name)
            it.SubItems.Add(d.Format)
            ' The Cards column shows main plus sideboard counts. For example, 60 main and 15 side
            ' cards display as 75.
            it.SubItems.Add((d.MainCount + d.SideCount).ToString())
            it.SubItems.Add(st)
            ' The Tag holds the Deck instance itself, so SelectedDecks hands back the same objects
            ' that came in through found, not copies.
            it.Tag = d
            it.Checked = (st <> "Unchanged")
            it.ForeColor = If(st = "New", Theme.Good, If(st = "Changed", Theme.Warn, Theme.TextDim))
            lv.Items.Add(it)
        Next

        ' The checkbox starts from AppSettings.Current.AutoBackupOnSync. This dialog only reads
        ' that setting, so changing the box affects just this import.
        chkBackup = Theme.MakeCheck("Create a safety backup of my library first", AppSettings.Current.AutoBackupOnSync)
        chkBackup.Location = New Point(16, 374)

        Dim btnAll = Theme.MakeButton("Select all", False, 90)
        btnAll.Location = New Point(16, 424)
        Dim btnNone = Theme.MakeButton("Select none", False, 100)
        btnNone.Location = New Point(114, 424)
        Dim ok = Theme.MakeButton("Import selected", True, 130)
        ok.Location = New Point(364, 424)
        ' Setting DialogResult on the buttons makes a click close the modal form with that result.
        ' AcceptButton and CancelButton below also map Enter and Esc to them.
        ok.DialogResult = DialogResult.OK
        Dim cancel = Theme.MakeButton("Cancel", False, 100)
        cancel.Location = New Point(504, 424)
        cancel.DialogResult = DialogResult.Cancel

        ' These handlers tick or untick every row and ignore each row's status.
        AddHandler btnAll.Click, Sub(s, e)
                                     For Each it As ListViewItem In lv.Items : it.Checked = True : Next
                                 End Sub
        AddHandler btnNone.Click, Sub(s, e)
                                      For Each it As ListViewItem In lv.Items : it.Checked = False : Next
                                  End Sub

        AcceptButton = ok
        CancelButton = cancel
        Controls.AddRange(New Control() {hdr, hdr2, lv, chkBackup, btnAll, btnNone, ok, cancel})
    End Sub

    Public ReadOnly Property MakeBackup As Boolean
        Get
            Return chkBackup.Checked
        End Get
    End Property

    ''' <summary>
    ''' Checked decks are returned in list order. If nothing is ticked, the result is an empty list
    ''' rather than Nothing.
    ''' </summary>
    Public Function SelectedDecks() As List(Of Deck)
        Dim r = New List(Of Deck)()
        For Each it As ListViewItem In lv.Items
            If it.Checked Then r.Add(CType(it.Tag, Deck))
        Next
        Return r
    End Function
End Class

''' <summary>
''' Loads a deck's fields into editable controls. The Deck is only modified when the caller invokes
''' ApplyTo, so cancelling leaves it untouched.
''' </summary>
Public Class DeckPropsDialog
    Inherits Form

    Private txtName As TextBox
    Private cmbFormat As ComboBox
    Private txtTags As TextBox
    Private chkFav As CheckBox

    Public Sub New(d As Deck, title As String)
        DialogHelpers.StyleDialog(Me, title, 440, 250)

        Dim lblName = Theme.MakeLabel("Deck name", True)
        lblName.Location = New Point(18, 18)
        txtName = New TextBox()
        txtName.Location = New Point(18, 38)
        txtName.Width = 400
        Theme.StyleInput(txtName)
        txtName.Text = d.Name

        Dim lblFmt = Theme.MakeLabel("Format", True)
        lblFmt.Location = New Point(18, 72)
        cmbFormat = New ComboBox()
        cmbFormat.Location = New Point(18, 92)
        cmbFormat.Width = 190
        ' The DropDown style lets the user type a format that is not in DeckRules.Formats. ApplyTo
        ' passes whatever text was typed through NormalizeFormat.
        cmbFormat.DropDownStyle = ComboBoxStyle.DropDown
        Theme.StyleInput(cmbFormat)
        For Each f In DeckRules.Formats : cmbFormat.Items.Add(f) : Next
        cmbFormat.Text = d.Format

        Dim lblTags = Theme.MakeLabel("Tags (comma separated)", True)
        lblTags.Location = New Point(228, 72)
        txtTags = New TextBox()
        txtTags.Location = New Point(228, 92)
        txtTags.Width = 190
        Theme.StyleInput(txtTags)
        txtTags.Text = d.Tags

        chkFav = Theme.MakeCheck("Mark as favorite", d.Favorite)
        chkFav.Location = New Point(18, 132)

        Dim ok = Theme.MakeButton("OK", True, 90)
        ok.Location = New Point(236, 200)
        ok.DialogResult = DialogResult.OK
        Dim cancel = Theme.MakeButton("Cancel", False, 90)
        cancel.Location = New Point(332, 200)
        cancel.DialogResult = DialogResult.Cancel

        AcceptButton = ok
        CancelButton = cancel
        Controls.AddRange(New Control() {lblName, txtName, lblFmt, cmbFormat, lblTags, txtTags, chkFav, ok, cancel})
    End Sub

    ''' <summary>
    ''' Writes the edited values back onto the given deck, and is meant to run after OK. A blank or
    ''' whitespace-only name becomes "Untitled Deck", while " Mono Red " is stored as "Mono Red".
    ''' Tags are trimmed only at the ends, and the comma-separated entries inside are kept as typed.
    ''' </summary>
    Public Sub ApplyTo(d As Deck)
        d.Name = If(txtName.Text.Trim() = "", "Untitled Deck", txtName.Text.Trim())
        d.Format = DeckRules.NormalizeFormat(cmbFormat.Text)
        d.Tags = txtTags.Text.Trim()
        d.Favorite = chkFav.Checked
    End Sub
End Class

''' <summary>
''' Collects a raw deck list and a name only. Parsing the text is left to whoever reads DeckText and
''' DeckName after the dialog closes.
''' </summary>
Public Class TextImportDialog
    Inherits Form

    Private txt As TextBox
    Private txtName As TextBox

    Public Sub New(Optional prefill As String = "", Optional nameHint As String = "")
        DialogHelpers.StyleDialog(Me, "Import deck from text", 560, 520)

        Dim hdr = Theme.MakeLabel("Paste a deck list - MTG Arena export, MTGGoldfish, Moxfield, Archidekt and similar all work.", True)
        hdr.Location = New Point(16, 14)
        Dim lblN = Theme.MakeLabel("Deck name", True)
        lblN.Location = New Point(16, 44)
        txtName = New TextBox()
        txtName.Location = New Point(16, 64)
        txtName.Width = 360
        Theme.StyleInput(txtName)
        ' An empty nameHint falls back to "Imported Deck".
        txtName.Text = If(nameHint <> "", nameHint, "Imported Deck")

        Dim btnPaste = Theme.MakeButton("Paste clipboard", False, 130)
        btnPaste.Location = New Point(390, 61)

        txt = New TextBox()
        txt.Multiline = True
        txt.ScrollBars = ScrollBars.Vertical
        txt.Location = New Point(16, 100)
        txt.Size = New Size(528, 358)
        Theme.StyleInput(txt)
        txt.Font = Theme.FontMono
        txt.Text = prefill

        AddHandler btnPaste.Click, Sub(s, e)
                                       ' Pasting replaces the whole text box rather than appending
                                       ' to it. If the clipboard holds no text, the box is left as
                                       ' it was.
                                       If Clipboard.ContainsText() Then txt.Text = Clipboard.GetText()
                                   End Sub

        Dim ok = Theme.MakeButton("Import", True, 110)
        ok.Location = New Point(318, 474)
        ok.DialogResult = DialogResult.OK
        Dim cancel = Theme.MakeButton("Cancel", False, 100)
        cancel.Location = New Point(444, 474)
        cancel.DialogResult = DialogResult.Cancel

        ' Only the cancel key is mapped, so Esc cancels and the import happens only by clicking
        ' the Import button.
        CancelButton = cancel
        Controls.AddRange(New Control() {hdr, lblN, txtName, btnPaste, txt, ok, cancel})
    End Sub

    ''' <summary>
    ''' The text is returned exactly as typed, without trimming, so leading blank lines reach the
    ''' parser.
    ''' </summary>
    Public ReadOnly Property DeckText As String
        Get
            Return txt.Text
        End Get
    End Property

    ''' <summary>
    ''' The name is trimmed and can be an empty string, so the caller must handle a blank name.
    ''' </summary>
    Public ReadOnly Property DeckName As String
        Get
            Return txtName.Text.Trim()
        End Get
    End Property
End Class
