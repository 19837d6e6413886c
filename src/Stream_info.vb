' Holds one stream part (sequence index, URL, downloaded bytes, ready flag, attempt count) and
' starts its download as soon as it is constructed. Each attempt raises the count, and a failure
' to start retries at once until five attempts; completion stores the bytes and marks the part
' ready.
Imports System.IO

Public Class Stream_info
    'Path (Download-URL Dictionary) => Contains Index, Download-URL, downloaded data
    Friend Property File_Index As Integer
    Friend Property File_URL As String
    Friend Property File_Ready As Boolean
    Friend Property File_Data As Byte()
    Friend Property File_Download_Count As Integer

    Friend Property Pro_Debug As Boolean

    Friend Sub New()

    End Sub

    Friend Sub New(Index_Nr As Integer, URL As String)
        File_Index = Index_Nr
        File_URL = URL
        File_Download_Count = 0
        File_Ready = False
        ' The transfer begins in the constructor, so adding an entry to the load list already
        ' starts its download.
        Download_Start()
    End Sub

    Friend Sub Download_Start()
        File_Download_Count += 1
        Try
            Error_Message(Nothing, "Download: " & File_URL & " FileID:" & File_Index)


            Dim WC As New Net.WebClient
            AddHandler WC.DownloadDataCompleted, AddressOf Download_Ready

            WC.DownloadDataAsync(New Uri(File_URL.Replace(vbLf, "")))
        Catch ex As Exception
            Error_Message(ex, "Download_start - " & File_URL)
            File_Ready = False
            ' Recursion stops once the count reaches 5, the count at which WC_Collect drops the
            ' part as skipped.
            If File_Download_Count < 5 Then Download_Start()
        End Try
    End Sub

    Private Sub Download_Ready(sender As System.Object, e As System.Net.DownloadDataCompletedEventArgs)
        Try
            ' e.Result throws when the download failed, so the catch leaves File_Data as Nothing;
            ' File_Ready is set either way so WC_Collect stops waiting on this part.
            File_Data = e.Result
            File_Ready = True
        Catch ex As Exception
            Error_Message(ex, "Download_Ready")
            File_Data = Nothing
            File_Ready = True
        End Try
    End Sub

End Class
