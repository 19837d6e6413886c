Imports System.IO

Public Class Class_Downloader

    Private ReadOnly _targetDir As String

    Private ReadOnly Pri_Caption As String
    Private ReadOnly Pri_URL_Load_list As New Dictionary(Of Integer, Stream_info)
    Private ReadOnly Pri_URL_Download_List As New ArrayList

    Friend Pri_Debug As Boolean                                         'Debug - log and console message on / off

    Friend URL_Index As Integer = 0                                     'Number of URL files in the list
    Friend Ready_Index As Integer = 0                                   'Number of completed files
    Private ReadOnly Pri_Start As Date
    Friend Skiped_Index As Integer = 0                                  'Number of Skiped parts 
    Friend Output_File As String                                        'Ouput file name
    Friend Error_Index As Integer = 0                                   'Error index

    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, ByVal minimumWorkingSetSize As IntPtr, ByVal maximumWorkingSetSize As IntPtr) As Integer

    Public Sub New(targetDir As String, Caption As String)
        _targetDir = targetDir
        Pri_Caption = Caption
        Pri_Start = Now
        Output_File = Path.Combine(_targetDir, Caption & "_" & Pri_Start.ToString("yyyyMMdd_HHmmss") & ".ts")
    End Sub


    ''' <summary>
    ''' Download video - or audio - streams parts to read files
    ''' </summary>
    ''' <param name="urlList">Files to load list</param>
    ''' <remarks>
    ''' Subroutine that add new files to loadlist, begins the download process and delivers the downloaded parts to their storage bins
    ''' </remarks>
    Friend Sub DownloadFiles(urlList As List(Of String))
        Try
            ' Duplicates in one batch are dropped first. URLs from earlier batches are filtered
            ' against Pri_URL_Download_List, which never shrinks, so each part is fetched at most
            ' once.
            urlList = urlList.Distinct().ToList 'Delete doubles in the list
            For i As Integer = 0 To urlList.Count - 1
                If Pri_URL_Download_List.IndexOf(urlList(i)) = -1 Then 'Only new URL's in list
                    Pri_URL_Download_List.Add(urlList(i)) 'take URL to internal list
                    ' The key is the running URL_Index, which fixes the write order. Creating the
                    ' Stream_info starts its download immediately.
                    Pri_URL_Load_list.Add(URL_Index, New Stream_info(URL_Index, urlList(i)))
                    URL_Index += 1
                    File_Write()
                End If
            Next
        Catch ex As Exception
            Error_Message(ex, "DownloadFiles")
        End Try
    End Sub

    'Write COnsole text  
    Private Sub File_Write()
        Dim y As Integer = Console.CursorTop
        ' Video progress goes on row 4 and any other caption on row 5. The cursor is then put
        ' back, but never above row 5.
        Console.SetCursorPosition(0, IIf(Pri_Caption = "Video", 4, 5))
        Console.WriteLine(Pri_Caption & " File " & Ready_Index & " from " & URL_Index & " ready" & IIf(Skiped_Index > 0, " skipped " & Skiped_Index, "") & " Recordtime: " & DateDiff(DateInterval.Minute, Pri_Start, Now) & " min")
        Console.SetCursorPosition(0, IIf(y < 5, 5, y))

        ' Checked on every progress update, so more than 10 skipped parts close the stream loader.
        If Skiped_Index > 10 Then
            Class_StreamLoad.Class_StreamLoad_Close()
            Error_Message(Nothing, "Ready:" & Ready_Index & " - Skipped:" & Skiped_Index & "Too many parts got skipped. The recording is ending.")
        End If
    End Sub

    ''' <summary>
    ''' Clear .Net memory
    ''' </summary>
    Friend Sub FlushMemory()
        GC.Collect() ' Force a garbage collection
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            ' only call this on Windows
            SetProcessWorkingSetSize(Diagnostics.Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
        End If
    End Sub

    ''' <summary>
    ''' Check loaded Streampart in order and write the data to file
    ''' </summary>

    Friend Sub WC_Collect()
        Try

            ' Iterates a sorted copy of the keys, so entries can be removed from the dictionary
            ' inside the loop.
            Dim Index_List As List(Of Integer) = Pri_URL_Load_list.Keys.ToList
            Index_List.Sort()

            ' An empty list counts toward the emergency brake just like a failure.
            If Index_List.Count = 0 Then Error_Index += 1

            For Each Index As Integer In Index_List 'write the downloaded URL's in the right order 

                Dim URLTable As Stream_info
                URLTable = Pri_URL_Load_list(Index)

                If URLTable.File_Ready = False Then
                    ' Stop at the first part that is still pending and has retries left, so later
                    ' parts are never written ahead of it.
                    If URLTable.File_Download_Count < 5 Then Exit For
                End If

                If URLTable.File_Download_Count > 0 And URLTable.File_Download_Count < 5 Then
                    Dim sendData As Byte() = URLTable.File_Data
                    If Not sendData Is Nothing Then
                        Try
                            Try
                                Error_Message(Nothing, "Write: " & URLTable.File_URL & " FileID:" & URLTable.File_Index)
                                Using binWriter As New BinaryWriter(File.Open(Output_File, FileMode.Append))
                                    binWriter.Write(sendData)
                                    binWriter.Close()
                                End Using
                            Catch ex As Exception
                                Error_Message(ex, "WC-Collect.Write")
                                Throw
                            End Try
                            Pri_URL_Load_list.Remove(Index)
                            Ready_Index += 1
                            File_Write()
                            Error_Index = 0 ' reset the emergency break counter (correct write - no Emergency)
                        Catch ex As Exception
                            Error_Message(ex, "WC-Collect.Merge")
                            Error_Index += 1
                            Skiped_Index += 1
                            Pri_URL_Load_list.Remove(Index)
                        End Try
                    Else
                        Error_Index += 1
                        Skiped_Index += 1
                        Pri_URL_Load_list.Remove(Index)
                    End If
                ElseIf URLTable.File_Download_Count > 4 Then
                    ' Reached after five or more attempts without a usable result: the part is
                    ' dropped and counted as skipped.
                    Dim dataLength As Integer = If(URLTable.File_Data Is Nothing, 0, URLTable.File_Data.Length)
                    Console.WriteLine("No Data in File " & Ready_Index & " (" & URLTable.File_URL & ") " & dataLength)
                    Error_Message(Nothing, "No Data in File " & Ready_Index & " (" & URLTable.File_URL & ") " & dataLength)
                    Pri_URL_Load_list.Remove(Index)
                    Skiped_Index += 1
                End If
            Next
            ' Error_Index is only reset by a successful write, so more than 25 consecutive empty
            ' or failed passes end the whole process.
            If Error_Index > 25 Then Environment.Exit(0)
            MemoryTools.FlushMemory()
        Catch ex As Exception
            Error_Message(ex, "WC_Collect")
        End Try
    End Sub


End Class
