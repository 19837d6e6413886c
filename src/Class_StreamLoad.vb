Imports System.Text.RegularExpressions

Public Class Class_StreamLoad

    Private Shared Pri_Run As Boolean                                   'Loop on / off - Class_StreamLoad_Close ends it
    Private ReadOnly Pri_Loads As New Dictionary(Of Class_Downloader, String) 'Downloader and the URL of its playlist
    Private ReadOnly Pri_WC As New Net.WebClient                        'Playlist loader

    ''' <summary>
    ''' Read the playlist: a media playlist is recorded as "Video", a master playlist as its first variant and its audio rendition
    ''' </summary>
    Public Sub New(URL As String, targetDir As String)
        Dim Lines As New List(Of String)
        Try
            Lines = Load_Lines(URL)
        Catch ex As Exception
            Error_Message(ex, "Class_StreamLoad - " & URL)
        End Try

        If Lines.Any(Function(l) l.StartsWith("#EXT-X-STREAM-INF")) Then
            Pri_Loads.Add(New Class_Downloader(targetDir, "Video"), Part_URLs(URL, Lines)(0)) 'first variant
            Dim Audio As String = Lines.Where(Function(l) l.StartsWith("#EXT-X-MEDIA") And l.Contains("TYPE=AUDIO")).Select(Function(l) Regex.Match(l, "URI=""([^""]+)""").Groups(1).Value).FirstOrDefault(Function(u) u <> "")
            If Audio IsNot Nothing Then Pri_Loads.Add(New Class_Downloader(targetDir, "Audio"), Part_URLs(URL, {Audio})(0))
        Else
            Pri_Loads.Add(New Class_Downloader(targetDir, "Video"), URL)
        End If
    End Sub

    ''' <summary>
    ''' Load the playlists, hand their parts to the downloaders and write what is ready, until Class_StreamLoad_Close
    ''' </summary>
    Friend Sub Stream_Load()
        Pri_Run = True
        Do While Pri_Run
            For Each Load As KeyValuePair(Of Class_Downloader, String) In Pri_Loads
                Try
                    Load.Key.DownloadFiles(Part_URLs(Load.Value, Load_Lines(Load.Value)))
                Catch ex As Exception
                    Error_Message(ex, "Stream_Load - " & Load.Value)
                End Try
                Load.Key.WC_Collect()
            Next
            Threading.Thread.Sleep(2000)
        Loop
    End Sub

    Public Shared Sub Class_StreamLoad_Close()
        Pri_Run = False
    End Sub

    'Playlist lines, trimmed (CR LF), without empty ones
    Private Function Load_Lines(URL As String) As List(Of String)
        Return Pri_WC.DownloadString(URL).Split(vbLf).Select(Function(l) l.Trim).Where(Function(l) l <> "").ToList
    End Function

    'The URI lines, resolved against the playlist's own URL
    Private Shared Function Part_URLs(URL As String, Lines As IEnumerable(Of String)) As List(Of String)
        Return Lines.Where(Function(l) Not l.StartsWith("#")).Select(Function(l) New Uri(New Uri(URL), l).AbsoluteUri).ToList
    End Function

End Class
