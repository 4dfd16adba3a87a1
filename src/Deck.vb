Imports System.Text

Public Class Deck
    ''' <summary>
    ''' Each new deck gets a fresh 32-hex-digit id with no dashes ("N" format); Clone and FromDict
    ''' decide whether it is kept or replaced.
    ''' </summary>
    Public Id As String = Guid.NewGuid().ToString("N")
    Public MtgaId As String = ""
    Public Name As String = "New Deck"
    Public Format As String = "Standard"
    Public Notes As String = ""
    Public Tags As String = ""
    Public Favorite As Boolean
    Public Created As Date = Date.Now
    Public Modified As Date = Date.Now
    Public Source As String = "Created in Deck Vault"
    ''' <summary>
    ''' The four boards; each entry carries its own Qty, so the counts below sum quantities rather
    ''' than list lengths.
    ''' </summary>
    Public Main As New List(Of DeckEntry)
    Public Side As New List(Of DeckEntry)
    Public Command As New List(Of DeckEntry)
    Public Companion As New List(Of DeckEntry)

    Public ReadOnly Property MainCount As Integer
        Get
            Return Main.Sum(Function(e) e.Qty)
        End Get
    End Property
    Public ReadOnly Property SideCount As Integer
        Get
            Return Side.Sum(Function(e) e.Qty)
        End Get
    End Property
    ''' <summary>
    ''' Sums quantities over all four boards, e.g. 60 main plus 15 side plus 1 commander gives 76.
    ''' </summary>
    Public ReadOnly Property TotalCards As Integer
        Get
            Return MainCount + SideCount + Command.Sum(Function(e) e.Qty) + Companion.Sum(Function(e) e.Qty)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new list in Main, Side, Command, Companion order, so adding to or removing from the
    ''' result leaves the deck's boards unchanged.
    ''' </summary>
    Public Function AllEntries() As List(Of DeckEntry)
        Dim l As New List(Of DeckEntry)
        l.AddRange(Main) : l.AddRange(Side) : l.AddRange(Command) : l.AddRange(Companion)
        Return l
    End Function

    ''' <summary>
    ''' Maps a board name to its live list; any name other than Sideboard, Commander or Companion,
    ''' including "Main" or an empty string, yields Main, and changes to the returned list change
    ''' the deck.
    ''' </summary>
    Public Function ListFor(board As String) As List(Of DeckEntry)
        Select Case board
            Case "Sideboard" : Return Side
            Case "Commander" : Return Command
            Case "Companion" : Return Companion
            Case Else : Return Main
        End Select
    End Function

    'Stable fingerprint for duplicate detection (ignores id/timestamps)
    Public Function Signature() As String
        Dim sb As New StringBuilder()
        sb.Append(Name).Append("|").Append(Format).Append("|")
        ' Entries are sorted by ArenaId, so entry order does not matter, and a ";" closes each
        ' board, so moving a card between boards changes the result; notes, tags, favorite, source
        ' and entry names are left out.
        For Each lst In New List(Of List(Of DeckEntry)) From {Main, Side, Command, Companion}
            ' e.g. a main board of ArenaId 5 x2 and ArenaId 3 x4 with empty other boards gives
            ' "Name|Format|3x4,5x2;;;;".
            sb.Append(String.Join(",", lst.OrderBy(Function(e) e.ArenaId).Select(Function(e) e.ArenaId & "x" & e.Qty)))
            sb.Append(";")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Copies every field except Id, Created and Modified; each board is rebuilt as a new list of
    ''' cloned entries, so the two decks' lists are separate.
    ''' </summary>
    Public Sub CopyFrom(o As Deck)
        Name = o.Name : Format = o.Format : Notes = o.Notes : Tags = o.Tags
        Favorite = o.Favorite : Source = o.Source : MtgaId = o.MtgaId
        Main = o.Main.Select(Function(e) e.Clone()).ToList()
        Side = o.Side.Select(Function(e) e.Clone()).ToList()
        Command = o.Command.Select(Function(e) e.Clone()).ToList()
        Companion = o.Companion.Select(Function(e) e.Clone()).ToList()
    End Sub

    Public Function Clone(keepId As Boolean) As Deck
        Dim c As New Deck()
        c.CopyFrom(Me)
        ' CopyFrom leaves the new object's timestamps at its own Date.Now, so they are copied
        ' here; without keepId the clone keeps its freshly generated Id.
        c.Created = Created : c.Modified = Modified
        If keepId Then c.Id = Id
        Return c
    End Function

    'mana colors present in the deck, e.g. "UB"
    Public Function GetColors() As String
        Dim [set] As New HashSet(Of Char)()
        ' Only Main and Command count; lands and cards with no cached data add no colors.
        For Each lst In New List(Of List(Of DeckEntry)) From {Main, Command}
            For Each e In lst
                Dim ci = CardService.Instance.TryGetCached(e.ArenaId)
                If ci Is Nothing OrElse ci.IsLand Then Continue For
                For Each c In ci.Colors : [set].Add(c) : Next
            Next
        Next
        Dim sb As New StringBuilder()
        ' Emitting in fixed WUBRG order makes the result independent of card order, e.g. cards
        ' colored "B" and "UB" give "UB"; characters outside WUBRG are dropped.
        For Each c In "WUBRG"
            If [set].Contains(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

    'deck is json-like dictionaries for persistence
    Private Shared Function EntriesToList(lst As List(Of DeckEntry)) As List(Of Object)
        Dim r As New List(Of Object)
        For Each e In lst
            Dim d As New Dictionary(Of String, Object)
            d("id") = e.ArenaId : d("qty") = e.Qty : d("name") = e.Name
            r.Add(d)
        Next
        Return r
    End Function
    Private Shared Function ListToEntries(o As Object) As List(Of DeckEntry)
        Dim r As New List(Of DeckEntry)
        For Each it In Jx.AsList(o)
            Dim d = Jx.AsDict(it)
            If d Is Nothing Then Continue For
            ' A stored qty of 0 or less is raised to 1.
            r.Add(New DeckEntry() With {.ArenaId = Jx.GetI(d, "id", 0), .Qty = Math.Max(1, Jx.GetI(d, "qty", 1)), .Name = Jx.GetS(d, "name", "")})
        Next
        Return r
    End Function

    Public Function ToDict() As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        d("id") = Id : d("mtgaId") = MtgaId : d("name") = Name : d("format") = Format : d("notes") = Notes
        d("tags") = Tags : d("favorite") = Favorite : d("source") = Source
        ' Round-trip "o" format with invariant culture, matching the RoundtripKind parse in
        ' FromDict.
        d("created") = Created.ToString("o", Globalization.CultureInfo.InvariantCulture)
        d("modified") = Modified.ToString("o", Globalization.CultureInfo.InvariantCulture)
        d("main") = EntriesToList(Main) : d("side") = EntriesToList(Side)
        d("command") = EntriesToList(Command) : d("companion") = EntriesToList(Companion)
        Return d
    End Function

    Public Shared Function FromDict(d As Dictionary(Of String, Object)) As Deck
        Dim x As New Deck()
        ' The new deck's generated Id is passed as the fallback for id.
        x.Id = Jx.GetS(d, "id", x.Id)
        x.MtgaId = Jx.GetS(d, "mtgaId", "")
        x.Name = Jx.GetS(d, "name", "Untitled")
        x.Format = Jx.GetS(d, "format", "Standard")
        x.Notes = Jx.GetS(d, "notes", "")
        x.Tags = Jx.GetS(d, "tags", "")
        x.Favorite = Jx.GetB(d, "favorite")
        x.Source = Jx.GetS(d, "source", "")
        Dim dt As Date
        ' When the text does not parse, the timestamp keeps the Date.Now set when the deck was
        ' constructed.
        If Date.TryParse(Jx.GetS(d, "created", ""), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, dt) Then x.Created = dt
        If Date.TryParse(Jx.GetS(d, "modified", ""), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, dt) Then x.Modified = dt
        x.Main = ListToEntries(Jx.Find(d, "main"))
        x.Side = ListToEntries(Jx.Find(d, "side"))
        x.Command = ListToEntries(Jx.Find(d, "command"))
        x.Companion = ListToEntries(Jx.Find(d, "companion"))
        Return x
    End Function
End Class
