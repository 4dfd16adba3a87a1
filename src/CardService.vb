Imports System.Collections.Generic
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Drawing
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Looks up card records by Arena id or by name against the Scryfall API and keeps them at three
''' levels: in-memory dictionaries, per-card JSON files on disk reached through a saved
''' Arena-to-Scryfall id map, and the network. Callers can block in EnsureDeckCards, ResolveByName
''' and Search. They can also enqueue ids with Queue, so that one background thread fetches them in
''' turn and raises CardLoaded. Images take a separate path: GetImage returns what is cached, and
''' otherwise schedules a pool worker that reads a hashed file or downloads the image, then raises
''' ImageLoaded. lockObj guards card state and imgLock guards image state, every JSON request passes
''' through Throttle, and failures surface through the rate-limited NetworkProblem event.
''' </summary>
Public Class CardService
    ''' <summary>
    ''' The constructor is private, so every caller shares one set of caches and queues and the
    ''' single lookup thread.
    ''' </summary>
    Public Shared ReadOnly Instance As New CardService()

    ''' <summary>
    ''' CardLoaded is raised on the lookup thread and ImageLoaded on a thread-pool thread, so
    ''' handlers that touch controls have to marshal to the UI thread.
    ''' </summary>
    Public Event CardLoaded(arenaId As Integer)
    Public Event ImageLoaded(url As String)
    Public Event NetworkProblem(message As String)

    ''' <summary>
    ''' byArena and byId index the same CardInfo objects, and arenaMap is the id map written to
    ''' disk. diskMiss remembers Arena ids that neither memory nor disk could supply, so
    ''' TryGetCached skips the file check next time.
    ''' </summary>
    Private ReadOnly byArena As New Dictionary(Of Integer, CardInfo)()
    Private ReadOnly byId As New Dictionary(Of String, CardInfo)()
    Private ReadOnly arenaMap As New Dictionary(Of Integer, String)()
    Private ReadOnly diskMiss As New HashSet(Of Integer)()

    ''' <summary>
    ''' missing holds ids the API answered with 404, which Queue and EnsureDeckCards never request
    ''' again. queued covers lookupQueue plus the id currently being fetched, which is why
    ''' PendingCount reads it.
    ''' </summary>
    Private ReadOnly missing As New HashSet(Of Integer)()
    Private ReadOnly queued As New HashSet(Of Integer)()
    Private ReadOnly lookupQueue As New Queue(Of Integer)()
    Private ReadOnly lockObj As New Object()
    ''' <summary>
    ''' Created by the first Queue call and never replaced.
    ''' </summary>
    Private lookupThread As Thread
    Private mapLoaded As Boolean
    Private mapDirty As Boolean

    Private ReadOnly throttleLock As New Object()
    ''' <summary>
    ''' MinValue makes the first gap huge, so the first request never sleeps.
    ''' </summary>
    Private lastCall As DateTime = DateTime.MinValue

    Private ReadOnly imgLock As New Object()
    Private ReadOnly imgCache As New Dictionary(Of String, Image)()
    Private ReadOnly imgOrder As New Queue(Of String)()
    Private ReadOnly imgPending As New HashSet(Of String)()
    ''' <summary>
    ''' imgFailed stores the time of each failure, so that GetImage suppresses retries of that URL
    ''' for 30 seconds.
    ''' </summary>
    Private ReadOnly imgFailed As New Dictionary(Of String, DateTime)()
    ''' <summary>
    ''' Caps concurrent image loads at four; further pool workers block in Wait.
    ''' </summary>
    Private ReadOnly imgSem As New SemaphoreSlim(4)
    Private lastNetNotice As DateTime = DateTime.MinValue

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Double-checked load of the id map, run once on first use.
    ''' </summary>
    Private Sub EnsureMapLoaded()
        If mapLoaded Then Return
        SyncLock lockObj
            If mapLoaded Then Return
            ' The flag is set before reading, so a missing or corrupt file is tried and logged
            ' once and the map simply starts empty.
            mapLoaded = True
            Try
                If File.Exists(Paths.MapFile) Then
                    Dim m = Jx.AsDict(Jx.Parse(File.ReadAllText(Paths.MapFile)))
                    If m IsNot Nothing Then
                        For Each kv In m
                            Dim k As Integer
                            ' Keys that do not parse as integers are skipped.
                            If Integer.TryParse(kv.Key, k) Then arenaMap(k) = Convert.ToString(kv.Value)
                        Next
                    End If
                End If
            Catch ex As Exception
                Program.LogError(ex)
            End Try
        End SyncLock
    End Sub

    Public Sub FlushMap()
        ' The map is copied under the lock and written outside it, so lookups are not held up by
        ' disk I/O. Keys become strings because the JSON object needs string keys.
        Dim snap As Dictionary(Of String, Object) = Nothing
        SyncLock lockObj
            If Not mapDirty Then Return
            mapDirty = False
            snap = New Dictionary(Of String, Object)()
            For Each kv In arenaMap
                snap(kv.Key.ToString()) = kv.Value
            Next
        End SyncLock
        Try
            File.WriteAllText(Paths.MapFile, Jx.Serialize(snap))
        Catch ex As Exception
            Program.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every card with a Scryfall id goes into byId, and a card with a positive Arena id also goes
    ''' into byArena. Only cards with both ids enter the saved map. A later registration of the same
    ''' id replaces the earlier one.
    ''' </summary>
    Public Sub Register(c As CardInfo)
        EnsureMapLoaded()
        SyncLock lockObj
            If c.ScryfallId <> "" Then byId(c.ScryfallId) = c
            If c.ArenaId > 0 Then
                byArena(c.ArenaId) = c
                If c.ScryfallId <> "" Then
                    arenaMap(c.ArenaId) = c.ScryfallId
                    mapDirty = True
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the raw API JSON at most once per Scryfall id and keeps any existing file. It then
    ''' registers the card, so the map points at that file. Cards without raw data or a Scryfall id
    ''' are ignored.
    ''' </summary>
    Public Sub Persist(c As CardInfo)
        If c Is Nothing OrElse c.Raw Is Nothing OrElse c.ScryfallId = "" Then Return
        Try
            Dim p = Path.Combine(Paths.CardsDir, c.ScryfallId & ".json")
            If Not File.Exists(p) Then File.WriteAllText(p, Jx.Serialize(c.Raw))
            Register(c)
        Catch ex As Exception
            Program.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads memory only: unlike TryGetCached, it never loads the map, reads files or records
    ''' misses.
    ''' </summary>
    Public Function Peek(arenaId As Integer) As CardInfo
        SyncLock lockObj
            Dim c As CardInfo = Nothing
            byArena.TryGetValue(arenaId, c)
            Return c
        End SyncLock
    End Function

    ''' <summary>
    ''' Lookup order is byArena, then the diskMiss short-circuit, then arenaMap to a Scryfall id,
    ''' then byId, then that id's JSON file. Any failure, including a corrupt file, ends in
    ''' diskMiss. Later calls for that id then return Nothing at once until ClearMemory or a
    ''' Register puts the card in byArena.
    ''' </summary>
    Public Function TryGetCached(arenaId As Integer) As CardInfo
        If arenaId <= 0 Then Return Nothing
        EnsureMapLoaded()
        SyncLock lockObj
            Dim c As CardInfo = Nothing
            If byArena.TryGetValue(arenaId, c) Then Return c
            If diskMiss.Contains(arenaId) Then Return Nothing
            Dim sfid As String = Nothing
            If arenaMap.TryGetValue(arenaId, sfid) Then
                If byId.TryGetValue(sfid, c) Then
                    byArena(arenaId) = c
                    Return c
                End If
                Dim p = Path.Combine(Paths.CardsDir, sfid & ".json")
                If File.Exists(p) Then
                    Try
                        c = CardInfo.FromScryfall(Jx.AsDict(Jx.Parse(File.ReadAllText(p))))
                        ' A card whose JSON lacks an Arena id is still cached under the id that
                        ' led here.
                        If c.ArenaId = 0 Then c.ArenaId = arenaId
                        byId(c.ScryfallId) = c
                        byArena(arenaId) = c
                        Return c
                    Catch
                    End Try
                End If
            End If
            diskMiss.Add(arenaId)
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Does not block. It skips ids that are cached, known to be 404, or already queued or in
    ''' flight, so repeated calls for one card cost a single lookup. Pulse wakes the thread if it is
    ''' waiting.
    ''' </summary>
    Public Sub Queue(arenaId As Integer)
        If arenaId <= 0 Then Return
        If TryGetCached(arenaId) IsNot Nothing Then Return
        SyncLock lockObj
            If missing.Contains(arenaId) OrElse queued.Contains(arenaId) Then Return
            queued.Add(arenaId)
            lookupQueue.Enqueue(arenaId)
            If lookupThread Is Nothing Then
                lookupThread = New Thread(AddressOf LookupLoop) With {.IsBackground = True, .Name = "CardLookup"}
                lookupThread.Start()
            End If
            Monitor.Pulse(lockObj)
        End SyncLock
    End Sub

    Public Sub QueueDeck(d As Deck)
        If d Is Nothing Then Return
        For Each e In d.AllEntries()
            Queue(e.ArenaId)
        Next
    End Sub

    Public Function PendingCount() As Integer
        SyncLock lockObj
            Return queued.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs for the life of the process and handles one id at a time. After an error it reports the
    ''' problem and pauses 1.5 seconds. The failed id leaves queued without being marked missing, so
    ''' a later Queue call can request it again.
    ''' </summary>
    Private Sub LookupLoop()
        Do
            Dim id As Integer = 0
            Dim more = False
            SyncLock lockObj
                ' Wait releases lockObj while it waits for up to 2 seconds, and the count is
                ' checked again because the wait may end by timeout.
                If lookupQueue.Count = 0 Then Monitor.Wait(lockObj, 2000)
                If lookupQueue.Count > 0 Then
                    id = lookupQueue.Dequeue()
                    more = True
                End If
            End SyncLock
            If Not more Then
                ' A wake-up with nothing queued is the moment to save the map, so map writes
                ' happen in quiet periods rather than after every card.
                FlushMap()
                Continue Do
            End If
            Dim loaded = False
            Try
                loaded = (FetchByArena(id) IsNot Nothing)
            Catch ex As Exception
                NotifyNetwork(ex.Message)
                Thread.Sleep(1500)
            End Try
            SyncLock lockObj
                queued.Remove(id)
            End SyncLock
            ' Raised after the lock is released and only when a card was found; 404s end silently.
            If loaded Then RaiseEvent CardLoaded(id)
        Loop
    End Sub

    ''' <summary>
    ''' A 404 marks the id missing and returns Nothing. Other WebExceptions and parse errors
    ''' propagate. A found card is forced to the requested Arena id, indexed and written to disk.
    ''' </summary>
    Private Function FetchByArena(id As Integer) As CardInfo
        Dim json As String
        Try
            json = HttpGet(AppSettings.Current.ApiBase & "/cards/arena/" & id)
        Catch ex As WebException
            Using resp = TryCast(ex.Response, HttpWebResponse)
                If resp IsNot Nothing AndAlso resp.StatusCode = HttpStatusCode.NotFound Then
                    SyncLock lockObj
                        missing.Add(id)
                    End SyncLock
                    Return Nothing
                End If
            End Using
            Throw
        End Try
        Dim c As CardInfo = CardInfo.FromScryfall(Jx.AsDict(Jx.Parse(json)))
        c.ArenaId = id
        Register(c)
        Persist(c)
        Return c
    End Function

    ''' <summary>
    ''' Blocks the calling thread while fetching each distinct positive Arena id that is not cached.
    ''' A network error is reported and the loop moves on. An id already in missing is skipped
    ''' without raising done. For example, with 22 distinct ids, 2 of them known missing, the last
    ''' report is progress(20, 22).
    ''' </summary>
    Public Sub EnsureDeckCards(d As Deck, progress As Action(Of Integer, Integer), cancel As Func(Of Boolean))
        Dim uniq = d.AllEntries().Select(Function(e) e.ArenaId).Where(Function(i) i > 0).Distinct().ToList()
        Dim done = 0
        For Each id In uniq
            ' Cancelling returns before the map is saved and before entry names are refreshed.
            If cancel IsNot Nothing AndAlso cancel() Then Return
            If TryGetCached(id) Is Nothing Then
                Try
                    SyncLock lockObj
                        If missing.Contains(id) Then
                            Continue For
                        End If
                    End SyncLock
                    FetchByArena(id)
                Catch ex As Exception
                    NotifyNetwork(ex.Message)
                End Try
            End If
            done += 1
            If progress IsNot Nothing Then progress(done, uniq.Count)
        Next
        FlushMap()
        ' Entries whose card could not be found keep their current name.
        For Each e In d.AllEntries()
            Dim c = Peek(e.ArenaId)
            If c IsNot Nothing Then e.Name = c.Name
        Next
    End Sub

    ''' <summary>
    ''' HasMore and Total come from the response, but Cards holds only the cards that carry an Arena
    ''' id, so Cards.Count can be below the page size.
    ''' </summary>
    Public Class SearchResult
        Public Cards As New List(Of CardInfo)()
        Public HasMore As Boolean
        Public Total As Integer
    End Class

    ''' <summary>
    ''' A 404 yields an empty result with HasMore False and Total 0, and other errors propagate.
    ''' Matches are registered in memory but not written to disk.
    ''' </summary>
    Public Function Search(query As String, page As Integer) As SearchResult
        Dim res As New SearchResult()
        Dim json As String
        Try
            json = HttpGet(AppSettings.Current.ApiBase & "/cards/search?q=" & Uri.EscapeDataString(query) & "&unique=cards&order=name&page=" & page)
        Catch ex As WebException
            Using resp = TryCast(ex.Response, HttpWebResponse)
                If resp IsNot Nothing AndAlso resp.StatusCode = HttpStatusCode.NotFound Then Return res
            End Using
            Throw
        End Try
        Dim root = Jx.AsDict(Jx.Parse(json))
        res.HasMore = Jx.GetB(root, "has_more")
        res.Total = Jx.GetI(root, "total_cards", 0)
        For Each item In Jx.GetList(root, "data")
            Dim c As CardInfo = CardInfo.FromScryfall(Jx.AsDict(item))
            If c.ArenaId <= 0 Then Continue For
            Register(c)
            res.Cards.Add(c)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Only WebExceptions, 404 among them, become Nothing; parse errors propagate.
    ''' </summary>
    Private Function TryGet(url As String) As CardInfo
        Try
            Return CardInfo.FromScryfall(Jx.AsDict(Jx.Parse(HttpGet(url))))
        Catch ex As WebException
            If ex.Response IsNot Nothing Then ex.Response.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries the most specific lookup first: set code with collector number, then exact name, then
    ''' fuzzy name. If the match has no Arena id, it searches for that exact name limited to Arena
    ''' and takes the first hit, which can be a different printing. When no Arena printing exists,
    ''' it returns Nothing.
    ''' </summary>
    Public Function ResolveByName(name As String, setCode As String, number As String) As CardInfo
        Dim c As CardInfo = Nothing
        If setCode <> "" AndAlso number <> "" Then c = TryGet(AppSettings.Current.ApiBase & "/cards/" & Uri.EscapeDataString(setCode.ToLowerInvariant()) & "/" & Uri.EscapeDataString(number))
        If c Is Nothing Then c = TryGet(AppSettings.Current.ApiBase & "/cards/named?exact=" & Uri.EscapeDataString(name))
        If c Is Nothing Then c = TryGet(AppSettings.Current.ApiBase & "/cards/named?fuzzy=" & Uri.EscapeDataString(name))
        If c Is Nothing Then Return Nothing
        If c.ArenaId <= 0 Then
            Dim sr = Search("!""" & c.Name & """ game:arena", 1)
            If sr.Cards.Count > 0 Then
                c = sr.Cards(0)
            Else
                Return Nothing
            End If
        End If
        Register(c)
        Persist(c)
        Return c
    End Function

    ''' <summary>
    ''' Holding throttleLock while sleeping makes concurrent JSON requests wait in turn and spaces
    ''' their starts at least 120 ms apart. For example, if the last call was 45 ms ago, this sleeps
    ''' 75 ms.
    ''' </summary>
    Private Sub Throttle()
        SyncLock throttleLock
            Dim gap = (DateTime.UtcNow - lastCall).TotalMilliseconds
            If gap < 120 Then Thread.Sleep(CInt(120 - gap))
            lastCall = DateTime.UtcNow
        End SyncLock
    End Sub

    ''' <summary>
    ''' GetResponse throws WebException on error statuses and timeouts, and callers inspect its
    ''' Response to tell a 404 apart.
    ''' </summary>
    Private Function HttpGet(url As String) As String
        Throttle()
        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.UserAgent = "MTGADeckVault/1.0 (+https://deckvault.example/)"
        req.Accept = "application/json;q=0.9,*/*;q=0.8"
        req.Timeout = 20000
        req.ReadWriteTimeout = 20000
        Using resp = CType(req.GetResponse(), HttpWebResponse)
            Using sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Not throttled; imgSem in its only caller bounds concurrency instead.
    ''' </summary>
    Private Function HttpGetBytes(url As String) As Byte()
        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.UserAgent = "MTGADeckVault/1.0 (+https://deckvault.example/)"
        req.Accept = "image/*,*/*;q=0.8"
        req.Timeout = 25000
        req.ReadWriteTimeout = 25000
        Using resp = CType(req.GetResponse(), HttpWebResponse)
            Using s = resp.GetResponseStream()
                Using ms As New MemoryStream()
                    s.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Raises at most one NetworkProblem per 20 seconds and drops the messages in between, so a
    ''' burst of failing downloads shows a single notice.
    ''' </summary>
    Private Sub NotifyNetwork(msg As String)
        If (DateTime.UtcNow - lastNetNotice).TotalSeconds < 20 Then Return
        lastNetNotice = DateTime.UtcNow
        RaiseEvent NetworkProblem(msg)
    End Sub

    ''' <summary>
    ''' Turns a URL into a 40-character lowercase hex SHA-1, so the same URL always names the same
    ''' cache file and URL characters never reach the file system.
    ''' </summary>
    Private Shared Function HashOf(s As String) As String
        Using sha = SHA1.Create()
            Dim b = sha.ComputeHash(Encoding.UTF8.GetBytes(s))
            Dim sb As New StringBuilder()
            For Each x In b
                sb.Append(x.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Image.FromStream needs its stream open for the image's lifetime, so the pixels are copied
    ''' into a new Bitmap and the stream and the original image can both be disposed.
    ''' </summary>
    Private Shared Function ImageFromBytes(data As Byte()) As Image
        Using ms As New MemoryStream(data)
            Using img As Image = Image.FromStream(ms)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    Public Function PeekImage(url As String) As Image
        If String.IsNullOrEmpty(url) Then Return Nothing
        SyncLock imgLock
            Dim img As Image = Nothing
            imgCache.TryGetValue(url, img)
            Return img
        End SyncLock
    End Function

    ''' <summary>
    ''' Does not block: it returns a cached image or Nothing. On a miss it schedules one worker per
    ''' URL. While that worker runs, or for 30 seconds after a failure, calls return Nothing without
    ''' starting new work, and callers learn of completion through ImageLoaded.
    ''' </summary>
    Public Function GetImage(url As String) As Image
        If String.IsNullOrEmpty(url) Then Return Nothing
        SyncLock imgLock
            Dim img As Image = Nothing
            If imgCache.TryGetValue(url, img) Then Return img
            If imgPending.Contains(url) Then Return Nothing
            Dim ft As DateTime
            If imgFailed.TryGetValue(url, ft) AndAlso (DateTime.UtcNow - ft).TotalSeconds < 30 Then Return Nothing
            imgPending.Add(url)
        End SyncLock
        ThreadPool.QueueUserWorkItem(AddressOf LoadImageWorker, url)
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries the disk file first. A cached file that fails to decode is replaced by a fresh
    ''' download. Bytes are written only after they decode, so undecodable data never reaches disk,
    ''' and write errors are ignored because the image is already in hand.
    ''' </summary>
    Private Sub LoadImageWorker(state As Object)
        Dim url As String = CStr(state)
        imgSem.Wait()
        Dim img As Image = Nothing
        Dim failed = False
        Try
            Dim p = Path.Combine(Paths.ImagesDir, HashOf(url) & ".jpg")
            If File.Exists(p) Then
                Try
                    img = ImageFromBytes(File.ReadAllBytes(p))
                Catch
                    img = Nothing
                End Try
            End If
            If img Is Nothing Then
                Dim data = HttpGetBytes(url)
                img = ImageFromBytes(data)
                Try
                    File.WriteAllBytes(p, data)
                Catch
                End Try
            End If
        Catch ex As Exception
            failed = True
            NotifyNetwork(ex.Message)
        Finally
            ' Released before the cache update, so the next queued load can start.
            imgSem.Release()
        End Try
        SyncLock imgLock
            imgPending.Remove(url)
            If failed OrElse img Is Nothing Then
                imgFailed(url) = DateTime.UtcNow
            Else
                imgCache(url) = img
                imgOrder.Enqueue(url)
                ' Eviction follows insertion order, not use: adding the 451st image removes the
                ' first one added.
                While imgOrder.Count > 450
                    imgCache.Remove(imgOrder.Dequeue())
                End While
            End If
        End SyncLock
        If Not failed AndAlso img IsNot Nothing Then RaiseEvent ImageLoaded(url)
    End Sub

    ''' <summary>
    ''' Clears in-memory cards, images and the miss and failure records, so the next lookups go back
    ''' to disk or network. The id map, the missing set, pending work and files on disk are kept.
    ''' </summary>
    Public Sub ClearMemory()
        SyncLock lockObj
            byArena.Clear()
            byId.Clear()
            diskMiss.Clear()
        End SyncLock
        SyncLock imgLock
            imgCache.Clear()
            imgOrder.Clear()
            imgFailed.Clear()
        End SyncLock
    End Sub
End Class
