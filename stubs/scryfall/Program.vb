' Stand-in for the Scryfall web API (https://api.scryfall.com), which these machines cannot reach.
' It listens on 127.0.0.1 at the port given on its command line and answers the requests that the
' program's CardService makes: a card by Arena id, by set and collector number, by exact or fuzzy
' name, and the paged card search, whose query it evaluates against the cards in cards.json beside
' it. Every card's image addresses point back at it and answer a plain placeholder picture.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Public Module Program
    Private Const PageSize As Integer = 10
    Private cards As List(Of Dictionary(Of String, Object))
    Private baseUrl As String
    ''' <summary>
    ''' libgdiplus crashes when several threads draw text at once, so pictures are drawn in turn.
    ''' </summary>
    Private ReadOnly drawLock As New Object()

    Public Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 8765)
        baseUrl = "http://127.0.0.1:" & port
        Dim root = CType(New JavaScriptSerializer().DeserializeObject(
            File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cards.json"))), Dictionary(Of String, Object))
        cards = CType(root("cards"), Object()).Cast(Of Dictionary(Of String, Object)).ToList()
        For Each c In cards
            AddImages(c)
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add(baseUrl & "/")
        listener.Start()
        Console.WriteLine("Scryfall stand-in: " & cards.Count & " cards on " & baseUrl)
        Do
            Dim ctx = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        Loop
    End Sub

    ''' <summary>
    ''' A two-faced card gets image addresses on each face, any other card on itself.
    ''' </summary>
    Private Sub AddImages(c As Dictionary(Of String, Object))
        ' Faces get their own image addresses whenever card_faces exists. Scryfall does this only
        ' for double-sided cards; split, flip and adventure cards keep a single image_uris on the
        ' card itself.
        Dim faces = TryCast(Find(c, "card_faces"), Object())
        If faces Is Nothing Then
            c("image_uris") = ImageUris(Str(c, "id"), 0)
        Else
            For i = 0 To faces.Length - 1
                CType(faces(i), Dictionary(Of String, Object))("image_uris") = ImageUris(Str(c, "id"), i)
            Next
        End If
    End Sub

    Private Function ImageUris(id As String, face As Integer) As Dictionary(Of String, Object)
        Dim u = baseUrl & "/img/" & id & "/" & face & "/"
        ' Only the small and normal sizes are given, and they are PNG; Scryfall's image_uris also
        ' hold large, png, art_crop and border_crop, and its small and normal images are JPG.
        Return New Dictionary(Of String, Object) From {{"small", u & "small.png"}, {"normal", u & "normal.png"}}
    End Function

    Private Function Find(c As Dictionary(Of String, Object), key As String) As Object
        Dim v As Object = Nothing
        c.TryGetValue(key, v)
        Return v
    End Function

    Private Function Str(c As Dictionary(Of String, Object), key As String) As String
        Return Convert.ToString(Find(c, key), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Try
            Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(p) Uri.UnescapeDataString(p)).ToArray()
            Dim q = ctx.Request.QueryString
            If parts.Length = 4 AndAlso parts(0) = "img" Then
                SendImage(ctx, parts(1), CInt(parts(2)), parts(3) = "normal.png")
            ElseIf parts.Length = 3 AndAlso parts(0) = "cards" AndAlso parts(1) = "arena" Then
                SendCard(ctx, cards.FirstOrDefault(Function(c) Str(c, "arena_id") = parts(2)))
            ElseIf parts.Length = 2 AndAlso parts(0) = "cards" AndAlso parts(1) = "search" Then
                SendSearch(ctx, If(q("q"), ""), If(q("page") Is Nothing, 1, Math.Max(1, CInt(q("page")))))
            ElseIf parts.Length = 2 AndAlso parts(0) = "cards" AndAlso parts(1) = "named" AndAlso q("exact") IsNot Nothing Then
                SendCard(ctx, cards.FirstOrDefault(Function(c) String.Equals(Str(c, "name"), q("exact").Trim(), StringComparison.OrdinalIgnoreCase)))
            ElseIf parts.Length = 2 AndAlso parts(0) = "cards" AndAlso parts(1) = "named" AndAlso q("fuzzy") IsNot Nothing Then
                ' Every word of the fuzzy name must appear in the card name, and the first such
                ' card in file order wins. Scryfall also forgives misspellings and answers 404
                ' when a name is ambiguous.
                Dim words = q("fuzzy").ToLowerInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                SendCard(ctx, If(words.Length = 0, Nothing, cards.FirstOrDefault(Function(c) words.All(Function(w) Str(c, "name").ToLowerInvariant().Contains(w)))))
            ElseIf parts.Length = 3 AndAlso parts(0) = "cards" Then
                SendCard(ctx, cards.FirstOrDefault(Function(c) String.Equals(Str(c, "set"), parts(1), StringComparison.OrdinalIgnoreCase) AndAlso
                                                               String.Equals(Str(c, "collector_number"), parts(2), StringComparison.OrdinalIgnoreCase)))
            Else
                SendNotFound(ctx)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Try
                Send(ctx, 400, "application/json", Encoding.UTF8.GetBytes("{""object"":""error"",""status"":400}"))
            Catch
            End Try
        End Try
    End Sub

    Private Sub Send(ctx As HttpListenerContext, status As Integer, type As String, body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = type
        ctx.Response.ContentLength64 = body.Length
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Private Sub SendJson(ctx As HttpListenerContext, o As Object)
        Send(ctx, 200, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(o)))
    End Sub

    Private Sub SendNotFound(ctx As HttpListenerContext)
        Send(ctx, 404, "application/json; charset=utf-8", Encoding.UTF8.GetBytes("{""object"":""error"",""code"":""not_found"",""status"":404}"))
    End Sub

    Private Sub SendCard(ctx As HttpListenerContext, c As Dictionary(Of String, Object))
        If c Is Nothing Then SendNotFound(ctx) Else SendJson(ctx, c)
    End Sub

    Private Sub SendSearch(ctx As HttpListenerContext, query As String, page As Integer)
        Dim test = New QueryParser(query).Parse()
        Dim hits = cards.Where(test).OrderBy(Function(c) Str(c, "name"), StringComparer.OrdinalIgnoreCase).ToList()
        If hits.Count = 0 Then SendNotFound(ctx) : Return
        ' The list omits next_page, which Scryfall sends whenever has_more is true. Pages hold
        ' PageSize (10) cards, against Scryfall's 175, so callers page much sooner here.
        SendJson(ctx, New Dictionary(Of String, Object) From {
            {"object", "list"}, {"total_cards", hits.Count}, {"has_more", page * PageSize < hits.Count},
            {"data", hits.Skip((page - 1) * PageSize).Take(PageSize).ToList()}})
    End Sub

    ''' <summary>
    ''' A card-sized picture in the card's first colour with its name on it, as PNG.
    ''' </summary>
    Private Sub SendImage(ctx As HttpListenerContext, id As String, face As Integer, large As Boolean)
        Dim c = cards.FirstOrDefault(Function(x) Str(x, "id") = id)
        If c Is Nothing Then SendNotFound(ctx) : Return
        Dim name = Str(c, "name").Split(New String() {" // "}, StringSplitOptions.None)
        Dim colors = TryCast(Find(c, "color_identity"), Object())
        Dim fill As Color = Color.FromArgb(150, 150, 150)
        If colors IsNot Nothing AndAlso colors.Length > 0 Then
            fill = Color.FromArgb(Array.IndexOf({"W", "U", "B", "R", "G"}, CStr(colors(0))) * 40 + 60, 110, 160 - Array.IndexOf({"W", "U", "B", "R", "G"}, CStr(colors(0))) * 20)
        End If
        Dim w = If(large, 488, 146), h = If(large, 680, 204)
        Dim png As Byte()
        SyncLock drawLock
            png = DrawPlaceholder(name(Math.Min(face, name.Length - 1)), fill, w, h)
        End SyncLock
        Send(ctx, 200, "image/png", png)
    End Sub

    Private Function DrawPlaceholder(text As String, fill As Color, w As Integer, h As Integer) As Byte()
        Using bmp As New Bitmap(w, h), g = Graphics.FromImage(bmp), ms As New MemoryStream()
            g.Clear(fill)
            Using f As New Font(FontFamily.GenericSansSerif, w / 14.0F, FontStyle.Bold, GraphicsUnit.Pixel)
                g.DrawString(text, f, Brushes.White, New RectangleF(w / 12.0F, w / 12.0F, w * 5 / 6.0F, h / 2.0F))
            End Using
            bmp.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Turns a search query into a test on a card: space-separated terms that must all hold,
    ''' parenthesised groups, and "or" between alternatives.
    ''' </summary>
    Private Class QueryParser
        Private ReadOnly toks As New List(Of String)
        Private pos As Integer

        Public Sub New(q As String)
            ' A token is "(", ")" or a run of characters up to a space or bracket; quotes group
            ' spaces into one token and are dropped.
            Dim i = 0
            While i < q.Length
                If Char.IsWhiteSpace(q(i)) Then i += 1 : Continue While
                If q(i) = "("c OrElse q(i) = ")"c Then toks.Add(q(i).ToString()) : i += 1 : Continue While
                Dim sb As New StringBuilder()
                Dim quoted = False
                While i < q.Length AndAlso (quoted OrElse Not (Char.IsWhiteSpace(q(i)) OrElse q(i) = "("c OrElse q(i) = ")"c))
                    If q(i) = """"c Then quoted = Not quoted Else sb.Append(q(i))
                    i += 1
                End While
                toks.Add(sb.ToString())
            End While
        End Sub

        Private Function Peek() As String
            Return If(pos < toks.Count, toks(pos), Nothing)
        End Function

        Public Function Parse() As Func(Of Dictionary(Of String, Object), Boolean)
            Dim left = ParseAll()
            While String.Equals(Peek(), "or", StringComparison.OrdinalIgnoreCase)
                pos += 1
                Dim a = left, b = ParseAll()
                left = Function(c) a(c) OrElse b(c)
            End While
            Return left
        End Function

        Private Function ParseAll() As Func(Of Dictionary(Of String, Object), Boolean)
            Dim terms As New List(Of Func(Of Dictionary(Of String, Object), Boolean))
            While Peek() IsNot Nothing AndAlso Peek() <> ")" AndAlso Not String.Equals(Peek(), "or", StringComparison.OrdinalIgnoreCase)
                If Peek() = "(" Then
                    pos += 1
                    terms.Add(Parse())
                    If Peek() = ")" Then pos += 1
                Else
                    terms.Add(Term(toks(pos)))
                    pos += 1
                End If
            End While
            Return Function(c) terms.All(Function(t) t(c))
        End Function

        Private Shared Function Term(t As String) As Func(Of Dictionary(Of String, Object), Boolean)
            If t.StartsWith("!") Then Return Function(c) String.Equals(Str(c, "name"), t.Substring(1), StringComparison.OrdinalIgnoreCase)
            Dim m = Regex.Match(t, "^(\w+)(:|>=|<=|=|<|>)(.+)$")
            ' A term starting with "-" does not match the key pattern and so becomes a name
            ' search. Scryfall reads a leading "-" as negation.
            If Not m.Success Then Return Function(c) Has(Str(c, "name"), t)
            Dim key = m.Groups(1).Value.ToLowerInvariant(), op = m.Groups(2).Value, v = m.Groups(3).Value.ToLowerInvariant()
            Select Case key
                Case "game" : Return Function(c) v = "arena" AndAlso Find(c, "arena_id") IsNot Nothing
                Case "t", "type" : Return Function(c) Has(Str(c, "type_line"), v)
                Case "o", "oracle" : Return Function(c) Has(Oracle(c), v)
                ' The operator is ignored and the rarity must match exactly, whereas Scryfall also
                ' accepts comparisons such as r>=rare.
                Case "r", "rarity" : Return Function(c) Str(c, "rarity") = v
                Case "s", "set", "e" : Return Function(c) Str(c, "set") = v
                Case "f", "format", "legal"
                    Return Function(c)
                               Dim legal = TryCast(Find(c, "legalities"), Dictionary(Of String, Object))
                               Dim st = If(legal Is Nothing, "", Str(legal, v))
                               Return st = "legal" OrElse st = "restricted"
                           End Function
                Case "cmc", "mv"
                    Dim n = Double.Parse(v, Globalization.CultureInfo.InvariantCulture)
                    Return Function(c)
                               Dim x = Convert.ToDouble(Find(c, "cmc"), Globalization.CultureInfo.InvariantCulture)
                               Select Case op
                                   Case ">=" : Return x >= n
                                   Case "<=" : Return x <= n
                                   Case ">" : Return x > n
                                   Case "<" : Return x < n
                                   Case Else : Return x = n
                               End Select
                           End Function
                Case "c", "color"
                    Return Function(c)
                               Dim have = Colors(c)
                               If v = "c" Then Return have = ""
                               Dim want = v.ToUpperInvariant()
                               If op = "=" Then Return want.Length = have.Length AndAlso want.All(Function(ch) have.Contains(ch))
                               Return want.All(Function(ch) have.Contains(ch))
                           End Function
                ' Unknown keys match no card here, so any query using one finds nothing.
                Case Else : Return Function(c) False
            End Select
        End Function

        Private Shared Function Has(text As String, part As String) As Boolean
            Return text.IndexOf(part, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function Faces(c As Dictionary(Of String, Object)) As IEnumerable(Of Dictionary(Of String, Object))
            Dim f = TryCast(Find(c, "card_faces"), Object())
            Return If(f Is Nothing, {c}, f.Cast(Of Dictionary(Of String, Object)))
        End Function

        Private Shared Function Oracle(c As Dictionary(Of String, Object)) As String
            Return String.Join(vbLf, Faces(c).Select(Function(f) Str(f, "oracle_text")))
        End Function

        Private Shared Function Colors(c As Dictionary(Of String, Object)) As String
            Return String.Concat(Faces(c).SelectMany(Function(f) If(TryCast(Find(f, "colors"), Object()), New Object() {})).Select(Function(x) CStr(x)).Distinct())
        End Function
    End Class
End Module
