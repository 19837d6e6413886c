' Stand-in for a live HLS stream server (the real one can't be had here): on 127.0.0.1 it serves a
' master playlist, a live video and a live audio playlist, and their parts, one new part a second.
' Start: StreamServer <port> <number of parts>
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module Module_StreamServer

    Sub Main(args As String())
        Dim Port As String = If(args.Length > 0, args(0), "8080")
        Dim Part_Count As Integer = If(args.Length > 1, CInt(args(1)), 20) 'after that the stream has stopped
        Dim Start As Date = Now
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Console.WriteLine("http://127.0.0.1:" & Port & "/master.m3u8")

        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Dim Published As Integer = Math.Min(Part_Count, Int((Now - Start).TotalSeconds) + 1) 'parts out so far
            Dim Request As String = Context.Request.Url.AbsolutePath.TrimStart("/"c)
            Dim Part As Match = Regex.Match(Request, "^(video|audio)/(\d+)\.ts$")
            Dim Body As String = Nothing
            If Request = "master.m3u8" Then
                Body = "#EXTM3U" & vbLf & "#EXT-X-MEDIA:TYPE=AUDIO,GROUP-ID=""aud"",NAME=""Audio"",URI=""audio.m3u8""" & vbLf &
                       "#EXT-X-STREAM-INF:BANDWIDTH=800000,AUDIO=""aud""" & vbLf & "video.m3u8" & vbLf
            ElseIf Request = "video.m3u8" Or Request = "audio.m3u8" Then
                Dim First As Integer = Math.Max(0, Published - 3) 'sliding window of the last three parts
                Body = "#EXTM3U" & vbLf & "#EXT-X-TARGETDURATION:1" & vbLf & "#EXT-X-MEDIA-SEQUENCE:" & First & vbLf
                For i As Integer = First To Published - 1
                    Body &= "#EXTINF:1.0," & vbLf & Request.Replace(".m3u8", "/") & i & ".ts" & vbLf
                Next
            ElseIf Part.Success AndAlso CInt(Part.Groups(2).Value) < Published Then
                Body = Part.Groups(1).Value & " part " & Part.Groups(2).Value & vbLf
            End If

            If Body Is Nothing Then Context.Response.StatusCode = 404 Else Context.Response.OutputStream.Write(Encoding.UTF8.GetBytes(Body))
            Context.Response.Close()
        Loop
    End Sub

End Module
