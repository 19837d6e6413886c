Imports System.IO

Module Module_Main

    Friend Pri_Debug As Boolean                                         'Debug - log and console message on / off
    Friend Pri_Log_File As String                                       'Log file in the target directory
    Private ReadOnly Pri_Log_Lock As New Object                         'Downloads end on pool threads: one writer at a time

    Sub Main(args As String())
        Dim Names As List(Of String) = args.Where(Function(a) a <> "-debug").ToList 'URL and target directory
        If Names.Count = 0 Then
            Console.WriteLine("Usage: CRStreamRec <playlist URL> [target directory] [-debug]")
            Exit Sub
        End If

        Dim targetDir As String = Path.GetFullPath(If(Names.Count > 1, Names(1), "."))
        Directory.CreateDirectory(targetDir)
        Pri_Debug = args.Contains("-debug")
        Pri_Log_File = Path.Combine(targetDir, "CRStreamRec.log")

        Console.Clear() 'rows 0 to 3: header, rows 4 and 5: progress of the downloaders
        Console.WriteLine("CRStreamRec - live HLS stream recorder")
        Console.WriteLine("Stream: " & Names(0))
        Console.WriteLine("Target: " & targetDir)
        Console.WriteLine("Recording ends when the stream stops")

        Dim StreamLoad As New Class_StreamLoad(Names(0), targetDir)
        StreamLoad.Stream_Load()
    End Sub

    ''' <summary>
    ''' Debug mode: append the message to the log file and write it to the console
    ''' </summary>
    Friend Sub Error_Message(ex As Exception, Message As String)
        If Not Pri_Debug Then Exit Sub
        Dim Line As String = Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Message & If(ex Is Nothing, "", " - " & ex.Message)
        SyncLock Pri_Log_Lock
            File.AppendAllText(Pri_Log_File, Line & Environment.NewLine)
        End SyncLock
        Console.WriteLine(Line)
    End Sub

End Module
