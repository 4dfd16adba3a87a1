Imports System.Web.Script.Serialization
Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' Wraps JavaScriptSerializer to turn JSON into loose dictionaries and object arrays, and adds
''' lenient typed getters over them. Objects come back as Dictionary(Of String, Object); AsDict and
''' AsList adapt values, and the Get functions look keys up through Find, returning defaults instead
''' of throwing on missing or malformed values. Callers can chain GetDict, GetList and GetS down
''' nested data without null checks.
''' </summary>
Public Module Jx

    Private Function NewSer() As JavaScriptSerializer
        Dim s As New JavaScriptSerializer()
        ' Raised limits keep large card data and libraries from being rejected by the serializer's
        ' defaults.
        s.MaxJsonLength = Integer.MaxValue
        s.RecursionLimit = 512
        Return s
    End Function

    Public Function Parse(json As String) As Object
        Return NewSer().DeserializeObject(json)
    End Function

    Public Function Serialize(o As Object) As String
        Return NewSer().Serialize(o)
    End Function

    Public Function AsDict(o As Object) As Dictionary(Of String, Object)
        Return TryCast(o, Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' Always returns a new list, never Nothing. Strings and dictionaries are enumerable but count
    ''' as non-lists, so "abc" yields an empty list, not three characters.
    ''' </summary>
    Public Function AsList(o As Object) As List(Of Object)
        Dim res As New List(Of Object)
        If o Is Nothing Then Return res
        If TypeOf o Is String Then Return res
        If TypeOf o Is Dictionary(Of String, Object) Then Return res
        Dim e = TryCast(o, System.Collections.IEnumerable)
        If e Is Nothing Then Return res
        For Each x In e
            res.Add(x)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Exact hash lookup first; the fallback scan is linear and returns the first case-insensitive
    ''' match in dictionary order.
    ''' </summary>
    Public Function Find(dict As Dictionary(Of String, Object), key As String) As Object
        If dict Is Nothing Then Return Nothing
        Dim v As Object = Nothing
        If dict.TryGetValue(key, v) Then Return v
        For Each kv In dict
            If String.Equals(kv.Key, key, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
        Next
        Return Nothing
    End Function

    Public Function HasKey(dict As Dictionary(Of String, Object), key As String) As Boolean
        If dict Is Nothing Then Return False
        For Each k In dict.Keys
            If String.Equals(k, key, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function GetS(dict As Dictionary(Of String, Object), key As String, Optional def As String = "") As String
        Dim v = Find(dict, key)
        If v Is Nothing Then Return def
        ' Invariant culture keeps 1.5 as "1.5" whatever the user's locale.
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Public Function ToInt(v As Object) As Integer
        If v Is Nothing Then Return 0
        Try
            If TypeOf v Is String Then
                Dim i As Integer
                ' "12" gives 12; "12.7" fails here, then parses as a double and CInt rounds it to
                ' 13, with halves going to even (2.5 gives 2). Anything unparseable gives 0.
                If Integer.TryParse(CStr(v), i) Then Return i
                Dim d As Double
                If Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return CInt(d)
                Return 0
            End If
            ' Booleans and numbers convert directly; overflow or an unconvertible type lands in
            ' Catch and gives 0.
            Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function

    Public Function GetI(dict As Dictionary(Of String, Object), key As String, Optional def As Integer = 0) As Integer
        Dim v = Find(dict, key)
        If v Is Nothing Then Return def
        Return ToInt(v)
    End Function

    Public Function GetD(dict As Dictionary(Of String, Object), key As String) As Double
        Dim v = Find(dict, key)
        If v Is Nothing Then Return 0
        Dim d As Double
        ' Going through a string handles numbers and quoted numbers alike; missing or unparseable
        ' values give 0, with no default parameter.
        If Double.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function

    Public Function GetB(dict As Dictionary(Of String, Object), key As String) As Boolean
        Dim v = Find(dict, key)
        If v Is Nothing Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        ' Only the text "true", in any case, counts; "1" or "yes" give False.
        Return String.Equals(Convert.ToString(v), "true", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function GetDict(dict As Dictionary(Of String, Object), key As String) As Dictionary(Of String, Object)
        Return AsDict(Find(dict, key))
    End Function

    Public Function GetList(dict As Dictionary(Of String, Object), key As String) As List(Of Object)
        Return AsList(Find(dict, key))
    End Function

End Module
