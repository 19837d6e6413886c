Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

Module MemoryTools

    <DllImport("kernel32.dll")>
    Private Function SetProcessWorkingSetSize(hProcess As IntPtr, dwMinimumWorkingSetSize As IntPtr, dwMaximumWorkingSetSize As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Asynchroned memory clear for .net processes
    ''' </summary>
    Public Async Function FlushMemory() As Task

        ' Runs on a pool thread, so the caller is not blocked by the full blocking, compacting
        ' collection below.
        Await Task.Run(Sub()
                           Try
                               GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced, True, True) ' Force a garbage collection
                               GC.WaitForPendingFinalizers() ' optional - Wait for pending finalizers to complete

                               ' Passing -1 for both sizes asks Windows to trim the working set;
                               ' any failure here is swallowed.
                               If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                                   ' only call this on Windows
                                   SetProcessWorkingSetSize(Diagnostics.Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
                               End If
                           Catch ex As Exception

                           End Try
                       End Sub)

    End Function


End Module
