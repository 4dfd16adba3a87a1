Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' Holds one card's details flattened from a card-database JSON object, plus derived type, legality
''' and image queries. FromScryfall maps top-level fields, fills gaps from the first face of
''' multi-face cards, and keeps the source dictionary in Raw. ImageUrl then picks among the four
''' image fields by size and face.
''' </summary>
Public Class CardInfo
    Public ArenaId As Integer
    Public ScryfallId As String = ""
    Public Name As String = ""
    Public ManaCost As String = ""
    Public Cmc As Double
    Public TypeLine As String = ""
    Public OracleText As String = ""
    Public Colors As String = ""
    Public ColorIdentity As String = ""
    Public Rarity As String = "common"
    Public SetCode As String = ""
    Public CollectorNumber As String = ""
    Public PowerToughness As String = ""
    Public ImgSmall As String = ""
    Public ImgNormal As String = ""
    Public ImgBackSmall As String = ""
    Public ImgBackNormal As String = ""
    Public PriceUsd As Double
    Public ScryUri As String = ""
    ''' <summary>
    ''' Format key to status text, copied verbatim from legalities.
    ''' </summary>
    Public Legal As New Dictionary(Of String, String)
    Public Raw As Dictionary(Of String, Object)

    ''' <summary>
    ''' Only the part before "//" is tested, and order sets priority: "Artifact Creature" gives
    ''' Creature, and "Artifact Land" gives Land because Land is checked first. Matching is
    ''' case-sensitive substring search.
    ''' </summary>
    Public ReadOnly Property PrimaryType As String
        Get
            Dim t = TypeLine
            Dim dslash = t.IndexOf("//", StringComparison.Ordinal)
            If dslash >= 0 Then t = t.Substring(0, dslash)
            If t.Contains("Land") Then Return "Land"
            For Each typ In New String() {"Creature", "Planeswalker", "Battle", "Instant", "Sorcery", "Artifact", "Enchantment"}
                If t.Contains(typ) Then Return typ
            Next
            Return "Other"
        End Get
    End Property

    Public ReadOnly Property IsLand As Boolean
        Get
            Return PrimaryType = "Land"
        End Get
    End Property

    Public ReadOnly Property IsBasicLand As Boolean
        Get
            Return TypeLine.Contains("Basic Land")
        End Get
    End Property

    ''' <summary>
    ''' Only the large back image is tested; a back face with just a small image counts as none.
    ''' </summary>
    Public ReadOnly Property HasBackFace As Boolean
        Get
            Return ImgBackNormal <> ""
        End Get
    End Property

    ''' <summary>
    ''' Returns "" both for a blank key and for an unknown format.
    ''' </summary>
    Public Function IsLegalIn(key As String) As String
        Dim v As String = Nothing
        If key <> "" AndAlso Legal.TryGetValue(key, v) Then Return v
        Return ""
    End Function

    ''' <summary>
    ''' Concatenates with no separator: ["W","U"] gives "WU".
    ''' </summary>
    Private Shared Function JoinList(items As List(Of Object)) As String
        Dim sb As New StringBuilder()
        For Each x In items
            sb.Append(Convert.ToString(x))
        Next
        Return sb.ToString()
    End Function

    Public Shared Function FromScryfall(d As Dictionary(Of String, Object)) As CardInfo
        Dim c As New CardInfo()
        c.Raw = d

        c.ScryfallId = Jx.GetS(d, "id", "")
        c.ArenaId = Jx.GetI(d, "arena_id", 0)
        c.Name = Jx.GetS(d, "name", "")
        c.ManaCost = Jx.GetS(d, "mana_cost", "")
        c.Cmc = Jx.GetD(d, "cmc")
        c.TypeLine = Jx.GetS(d, "type_line", "")
        c.OracleText = Jx.GetS(d, "oracle_text", "")
        c.Rarity = Jx.GetS(d, "rarity", "common")
        c.SetCode = Jx.GetS(d, "set", "")
        c.CollectorNumber = Jx.GetS(d, "collector_number", "")
        c.ScryUri = Jx.GetS(d, "scryfall_uri", "")
        c.Colors = JoinList(Jx.GetList(d, "colors"))
        c.ColorIdentity = JoinList(Jx.GetList(d, "color_identity"))

        Dim p = Jx.GetS(d, "power", "")
        Dim t = Jx.GetS(d, "toughness", "")
        ' Either half alone still produces a slash: power "2" with no toughness gives "2/".
        If p <> "" OrElse t <> "" Then c.PowerToughness = p & "/" & t

        Dim faces = Jx.GetList(d, "card_faces")
        Dim iu = Jx.GetDict(d, "image_uris")
        ' Top-level images win; only without them are face images read, the first face as the
        ' front and the second as the back.
        If iu IsNot Nothing Then
            c.ImgSmall = Jx.GetS(iu, "small", "")
            c.ImgNormal = Jx.GetS(iu, "normal", "")
        ElseIf faces.Count > 0 Then
            Dim f0 = Jx.GetDict(Jx.AsDict(faces(0)), "image_uris")
            If f0 IsNot Nothing Then
                c.ImgSmall = Jx.GetS(f0, "small", "")
                c.ImgNormal = Jx.GetS(f0, "normal", "")
            End If
            If faces.Count > 1 Then
                Dim f1 = Jx.GetDict(Jx.AsDict(faces(1)), "image_uris")
                If f1 IsNot Nothing Then
                    c.ImgBackSmall = Jx.GetS(f1, "small", "")
                    c.ImgBackNormal = Jx.GetS(f1, "normal", "")
                End If
            End If
        End If

        ' Face data fill only the fields still empty after the top-level read.
        If faces.Count > 0 Then
            Dim f0 = Jx.AsDict(faces(0))
            If c.ManaCost = "" Then c.ManaCost = Jx.GetS(f0, "mana_cost", "")
            If c.Colors = "" Then c.Colors = JoinList(Jx.GetList(f0, "colors"))
            If c.PowerToughness = "" Then
                Dim fp = Jx.GetS(f0, "power", "")
                ' Used only when the face has a power; its toughness may still be blank.
                If fp <> "" Then c.PowerToughness = fp & "/" & Jx.GetS(f0, "toughness", "")
            End If
            If c.OracleText = "" Then
                Dim texts As New List(Of String)
                For Each fc In faces
                    texts.Add(Jx.GetS(Jx.AsDict(fc), "oracle_text", ""))
                Next
                ' Joins every face's text with a dash line between; a face without text adds an
                ' empty segment.
                c.OracleText = String.Join(vbLf & "—" & vbLf, texts)
            End If
        End If

        Dim prices = Jx.GetDict(d, "prices")
        ' A missing or null usd price leaves PriceUsd at 0.
        If prices IsNot Nothing Then c.PriceUsd = Jx.GetD(prices, "usd")

        Dim legals = Jx.GetDict(d, "legalities")
        If legals IsNot Nothing Then
            For Each kv In legals
                c.Legal(kv.Key) = Convert.ToString(kv.Value)
            Next
        End If

        Return c
    End Function

    Public Function ImageUrl(large As Boolean, Optional back As Boolean = False) As String
        If back Then Return If(large, ImgBackNormal, ImgBackSmall)
        Return If(large, ImgNormal, ImgSmall)
    End Function

End Class
