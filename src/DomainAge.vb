Imports System.Globalization
Imports System.IO
Imports System.Text.Json

''' <summary>
''' When a mail domain was registered, as its registry's RDAP answer says, kept in a cache file
''' in the folder so each domain is asked about once. It never throws: an age that can't be had
''' is simply not known.
''' </summary>
Public Class DomainAge
    ' Endings sold for next to nothing, where throwaway domains gather.
    Private Shared ReadOnly Cheap As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "top", "xyz", "icu", "buzz", "click", "cyou", "rest", "monster", "cfd", "sbs", "bond", "quest",
        "lol", "mom", "autos", "boats", "beauty", "hair", "skin", "makeup", "homes", "yachts", "fun",
        "online", "site", "space", "website", "store", "club", "work", "loan", "win", "bid", "tk", "ml",
        "ga", "cf", "gq", "pw", "cam"}

    Private ReadOnly Folder As String
    Private ReadOnly Gate As New Object
    Private Known As Dictionary(Of String, Date?) = Nothing

    ''' <summary>How many questions may still go to the net; each lookup spends one. None until set.</summary>
    Public Property Budget As Integer = 0

    ''' <summary>Where the RDAP answer is asked for, the domain put on the end; rdap.org hands on to the registry's own.</summary>
    Public Property Registry As String = "https://rdap.org/domain/"

    Public Sub New(Where As String)
        Folder = If(Where, "")
    End Sub

    ''' <summary>The usual home of the cache, in the local application data.</summary>
    Public Shared Function Usually() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                            "Zenratro", "Desktop Minder", "Ages")
    End Function

    ''' <summary>True for a domain under one of the cheap endings.</summary>
    Public Shared Function IsCheap(Domain As String) As Boolean
        Dim Name = If(Domain, "").Trim().TrimEnd("."c)
        Return Name.Contains(".") AndAlso Cheap.Contains(Name.Substring(Name.LastIndexOf("."c) + 1))
    End Function

    Private ReadOnly Property Cache As String
        Get
            Return Path.Combine(Folder, "DomainAges.txt")
        End Get
    End Property

    ''' <summary>
    ''' When the domain was registered (UTC), from the cache; asked of the registry only when Look
    ''' is on and Budget is left. Nothing when it isn't known.
    ''' </summary>
    Public Function Created(Domain As String, Look As Boolean) As Date?
        Try
            Dim Name = If(Domain, "").Trim().ToLowerInvariant()
            If Name = "" Then Return Nothing
            SyncLock Gate
                If Known Is Nothing Then Known = Recalled()
                Dim Had As Date? = Nothing
                If Known.TryGetValue(Name, Had) Then Return Had
                If Not Look OrElse Budget <= 0 Then Return Nothing
                Budget -= 1
            End SyncLock
            Dim Answer = Asked(Name)
            If Answer Is Nothing Then Return Nothing
            Dim Registered = RegisteredIn(Answer)
            SyncLock Gate
                Known(Name) = Registered
                Directory.CreateDirectory(Folder)
                ' A domain the registry answered for without a date is kept as "-", so it isn't asked again.
                File.AppendAllText(Cache, Name & vbTab & If(Registered.HasValue, Registered.Value.Ticks.ToString(), "-") & Environment.NewLine)
            End SyncLock
            Return Registered
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function Recalled() As Dictionary(Of String, Date?)
        Dim Out As New Dictionary(Of String, Date?)(StringComparer.OrdinalIgnoreCase)
        Try
            If Not File.Exists(Cache) Then Return Out
            For Each Line In File.ReadAllLines(Cache)
                Dim Parts = Line.Split(vbTab(0))
                Dim Ticks As Long
                If Parts.Length <> 2 OrElse Parts(0) = "" Then Continue For
                Out(Parts(0)) = If(Long.TryParse(Parts(1), Ticks), New Date(Ticks, DateTimeKind.Utc), CType(Nothing, Date?))
            Next
        Catch ex As Exception
        End Try
        Return Out
    End Function

    ' The registry's answer, or Nothing when none came.
    Private Function Asked(Name As String) As String
        Try
            Dim Ascii = New IdnMapping().GetAscii(Name)
            Using Web As New Net.Http.HttpClient With {.Timeout = TimeSpan.FromSeconds(15)}
                Web.DefaultRequestHeaders.Accept.ParseAdd("application/rdap+json")
                Using Answer = Web.GetAsync(Registry & Ascii).GetAwaiter().GetResult()
                    If Not Answer.IsSuccessStatusCode Then Return Nothing
                    Return Answer.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' The date of the "registration" event in an RDAP domain answer.
    Private Shared Function RegisteredIn(Json As String) As Date?
        Try
            Using Doc = JsonDocument.Parse(Json)
                Dim Events As JsonElement
                If Not Doc.RootElement.TryGetProperty("events", Events) Then Return Nothing
                For Each E In Events.EnumerateArray()
                    Dim Action As JsonElement, Stamp As JsonElement
                    If E.TryGetProperty("eventAction", Action) AndAlso Action.GetString() = "registration" AndAlso
                       E.TryGetProperty("eventDate", Stamp) Then
                        Return DateTime.Parse(Stamp.GetString(), CultureInfo.InvariantCulture,
                                              DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
                    End If
                Next
            End Using
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
End Class
