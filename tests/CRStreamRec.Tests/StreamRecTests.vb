Imports System.IO
Imports System.Threading
Imports Xunit

'One class: the loader's stop switch, the debug switch and the console are shared by all tests
Public Class StreamRecTests

    ''' <summary>
    ''' Main is given only "-debug", which it filters out, so no names remain: it prints the usage
    ''' line and returns before clearing the console or creating any directory.
    ''' </summary>
    <Fact>
    Sub Main_without_URL_prints_the_usage_line_only()
        Dim Out As New StringWriter
        Console.SetOut(Out)
        Module_Main.Main({"-debug"})
        ' Console output is shared by every test, so it is reset to an auto-flushing standard
        ' output writer before asserting; otherwise later writes would still land in this
        ' StringWriter.
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        Assert.Equal("Usage: CRStreamRec <playlist URL> [target directory] [-debug]" & Environment.NewLine, Out.ToString)
    End Sub

    <Fact>
    Sub Error_Message_logs_and_shows_a_line_in_debug_mode_only()
        ' A fresh temp directory means the log file does not exist yet, so after both calls it can
        ' hold only what the debug-mode call wrote.
        Module_Main.Pri_Log_File = Path.Combine(Directory.CreateTempSubdirectory().FullName, "CRStreamRec.log")
        Dim Out As New StringWriter
        Console.SetOut(Out)
        ' Pri_Debug is still False here, so Error_Message returns at once and neither the file nor
        ' the console gets this line.
        Error_Message(New Exception("lost"), "quiet")
        Module_Main.Pri_Debug = True
        Error_Message(New Exception("lost"), "Download: part")
        ' Pri_Debug is a shared module field, so it is switched back off to keep the other tests
        ' from logging.
        Module_Main.Pri_Debug = False
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d Download: part - lost\r?\n$", File.ReadAllText(Module_Main.Pri_Log_File))
        ' The console and the file both get the same line followed by a newline, so their contents
        ' must be equal.
        Assert.Equal(File.ReadAllText(Module_Main.Pri_Log_File), Out.ToString)
    End Sub

    <Fact>
    Sub A_media_playlist_is_recorded_in_order_until_closed()
        ' The CR LF line ends are removed by the split on LF and the trim in Load_Lines. Only
        ' lines starting with "#" are dropped, so p2.ts counts as a part even though no #EXTINF
        ' comes before it. "p0.ts" resolves against the playlist URL to Base & "p0.ts".
        Dim Base As String = Serve(New Dictionary(Of String, String) From {
            {"/live.m3u8", "#EXTM3U" & vbCrLf & "#EXTINF:1," & vbCrLf & "p0.ts" & vbCrLf & "#EXTINF:1," & vbCrLf & "p1.ts" & vbCrLf & "p2.ts" & vbCrLf},
            {"/p0.ts", "p0"}, {"/p1.ts", "p1"}, {"/p2.ts", "p2"}})
        Assert.Equal({"p0p1p2"}, Record(Base & "live.m3u8", {"p0p1p2"}))
    End Sub

    <Fact>
    Sub A_master_playlist_gives_a_Video_and_an_Audio_file()
        ' The first #EXT-X-STREAM-INF variant, v/live.m3u8, is recorded and x/live.m3u8 is
        ' ignored. The audio URI a/live.m3u8 is taken from the quoted URI= value. Parts resolve
        ' against their own playlist, so "v0.ts" becomes Base & "v/v0.ts".
        Dim Base As String = Serve(New Dictionary(Of String, String) From {
            {"/master.m3u8", "#EXTM3U" & vbLf & "#EXT-X-MEDIA:TYPE=AUDIO,GROUP-ID=""a"",URI=""a/live.m3u8""" & vbLf & "#EXT-X-STREAM-INF:BANDWIDTH=1" & vbLf & "v/live.m3u8" & vbLf & "#EXT-X-STREAM-INF:BANDWIDTH=2" & vbLf & "x/live.m3u8" & vbLf},
            {"/v/live.m3u8", "v0.ts" & vbLf & "v1.ts" & vbLf}, {"/v/v0.ts", "v0"}, {"/v/v1.ts", "v1"},
            {"/a/live.m3u8", "a0.ts" & vbLf & "a1.ts" & vbLf}, {"/a/a0.ts", "a0"}, {"/a/a1.ts", "a1"}})
        ' Sorting the paths puts the Audio_ file before the Video_ file.
        Assert.Equal({"a0a1", "v0v1"}, Record(Base & "master.m3u8", {"a0a1", "v0v1"})) 'Audio_… and Video_… files
    End Sub

    <Fact>
    Sub Failed_parts_are_skipped_and_counted_and_later_parts_keep_their_order()
        Dim Base As String = Serve(New Dictionary(Of String, String) From {{"/p0.ts", "p0"}, {"/p3.ts", "p3"}})
        Dim Downloader As New Class_Downloader(Directory.CreateTempSubdirectory().FullName, "Video")
        Downloader.DownloadFiles({Base & "p0.ts", Base & "p1.ts", "no url", Base & "p3.ts"}.ToList) 'p1: 404, "no url": a failed start
        ' Four URLs were handed over, so Collect waits until ready plus skipped parts reach 4.
        Collect(Downloader, 4)
        Assert.Equal(2, Downloader.Skiped_Index)
        Assert.Equal("p0p3", File.ReadAllText(Downloader.Output_File))
        Assert.Equal(5, New Stream_info(0, "no url").File_Download_Count) 'five attempts in all
        Dim Blocked As New Class_Downloader(Directory.CreateTempSubdirectory().FullName, "Video")
        ' A directory sitting at the output file's path makes writing the part fail. The test
        ' expects the part to be skipped, not counted as ready.
        Directory.CreateDirectory(Blocked.Output_File) 'the append fails
        Blocked.DownloadFiles({Base & "p0.ts"}.ToList)
        Collect(Blocked, 1)
        Assert.Equal({0, 1}, {Blocked.Ready_Index, Blocked.Skiped_Index})
    End Sub

    <Fact>
    Sub More_than_10_skipped_parts_end_the_recording()
        ' live.m3u8 lists p0 to p11, but only p11 is served.
        Dim Files As New Dictionary(Of String, String) From {{"/live.m3u8", ""}, {"/p11.ts", "p11"}}
        For i As Integer = 0 To 11
            Files("/live.m3u8") &= "p" & i & ".ts" & vbLf 'p0 to p10 answer 404
        Next
        ' The "records" directory does not exist yet; Main creates it through
        ' Directory.CreateDirectory.
        Dim Dir As String = Path.Combine(Directory.CreateTempSubdirectory().FullName, "records")
        ' Stream_Load loops until it is stopped, so Main runs on its own thread, and the test
        ' expects it to return within 20 s without Close being called.
        Dim Main_Thread As New Thread(Sub() Module_Main.Main({Serve(Files) & "live.m3u8", Dir}))
        Main_Thread.Start()
        Dim Returned As Boolean = Main_Thread.Join(20000)
        ' Pri_Run is shared, so this call stops any loop that is still running, even when the join
        ' timed out.
        Class_StreamLoad.Class_StreamLoad_Close()
        Assert.True(Returned)
        Assert.Equal("p11", File.ReadAllText(Directory.GetFiles(Dir, "Video_*.ts").Single))
    End Sub

    <Fact>
    Sub WC_Collect_flushes_the_memory()
        Dim Before As Integer = GC.CollectionCount(GC.MaxGeneration)
        Call New Class_Downloader(Directory.CreateTempSubdirectory().FullName, "Video").WC_Collect()
        ' The test polls for up to 5 s (100 × 50 ms) for a full collection to be counted.
        For Wait As Integer = 1 To 100
            If GC.CollectionCount(GC.MaxGeneration) > Before Then Exit For
            Thread.Sleep(50)
        Next
        Assert.True(GC.CollectionCount(GC.MaxGeneration) > Before)
    End Sub

    'Runs WC_Collect until the given number of parts is ready or skipped (5 s at most)
    Private Shared Sub Collect(Downloader As Class_Downloader, Parts As Integer)
        ' 20 passes × 250 ms gives at most 5 s.
        For Pass As Integer = 1 To 20
            If Downloader.Ready_Index + Downloader.Skiped_Index = Parts Then Exit For
            Thread.Sleep(250)
            Downloader.WC_Collect()
        Next
    End Sub

    'Runs the loader's loop until the .ts files hold as many bytes as expected (20 s at most), closes it and returns their contents
    Private Shared Function Record(URL As String, Expected As String()) As String()
        Dim Dir As String = Directory.CreateTempSubdirectory().FullName
        Dim Loop_Thread As New Thread(AddressOf New Class_StreamLoad(URL, Dir).Stream_Load)
        Loop_Thread.Start()
        For Wait As Integer = 1 To 100
            ' The expected strings are ASCII, so their character count equals the byte count
            ' written, e.g. "p0p1p2" is 6 bytes.
            If Directory.GetFiles(Dir, "*.ts").Sum(Function(f) New FileInfo(f).Length) >= Expected.Sum(Function(e) e.Length) Then Exit For
            Thread.Sleep(200)
        Next
        Class_StreamLoad.Class_StreamLoad_Close()
        ' After Close, the loop finishes its current pass and its 2 s sleep, so 5 s is allowed for
        ' the join.
        Assert.True(Loop_Thread.Join(5000))
        Return Directory.GetFiles(Dir, "*.ts").Order().Select(AddressOf File.ReadAllText).ToArray
    End Function

    'Serves the given paths on a free port of 127.0.0.1; any other path answers 404
    Private Shared Function Serve(Files As Dictionary(Of String, String)) As String
        ' Port 0 lets the system pick a free port. The probe is stopped so that HttpListener can
        ' bind to that port.
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Base As String = "http://127.0.0.1:" & CType(Probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        Probe.Stop()
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add(Base)
        Listener.Start()
        ' Making it a background thread means the endless GetContext loop does not keep the test
        ' process alive.
        Dim Server As New Thread(Sub()
                                     Do
                                         Dim Context As Net.HttpListenerContext = Listener.GetContext()
                                         Dim Body As String = Nothing
                                         ' Keys are matched against AbsolutePath, which keeps the
                                         ' leading "/", so the dictionaries use keys such as
                                         ' "/p0.ts".
                                         If Files.TryGetValue(Context.Request.Url.AbsolutePath, Body) Then Context.Response.OutputStream.Write(Text.Encoding.UTF8.GetBytes(Body)) Else Context.Response.StatusCode = 404
                                         Context.Response.Close()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        Server.Start()
        Return Base
    End Function

End Class
