' Throttles memory trimming and cleanup to once per interval, and reports process and machine
' memory figures. FlushMemory sets the shared timestamp that ClearResourcesIfNeeded checks, so
' callers may invoke it often. Process memory comes from a performance counter, and physical
' memory from GlobalMemoryStatusEx.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GALVENO.MailPolicy.Core.Logging

Public Class HealthMonitor

    Private Shared Log As ILogger = LogManager.GetLogger("HealthMonitor")

    Private Shared _lastMemoryFlush As DateTime = DateTime.MinValue
    Private Shared _memoryFlushInterval As TimeSpan = TimeSpan.FromMinutes(30)
    Private Shared _clearLock As New Object

    Public Shared Sub ClearResourcesIfNeeded()

        ' This check runs before taking the lock so frequent callers return without contention:
        ' after a flush at 10:00, calls before 10:30 return here.
        If DateTime.Now.Subtract(_lastMemoryFlush) < _memoryFlushInterval Then Return

        ' If another thread holds the lock past 250 ms, this call skips the work instead of
        ' waiting.
        If Monitor.TryEnter(_clearLock, TimeSpan.FromMilliseconds(250)) Then

            Try

                Try
                    Dim MemoryUsageBefore As Long

                    ' The check is repeated because a thread that held the lock may have just
                    ' flushed; the Return still passes through the Finally that releases the lock.
                    If DateTime.Now.Subtract(_lastMemoryFlush) < _memoryFlushInterval Then Return

                    Log.Debug("ClearResourcesIfNeeded: Start clearing resources.")

                    ' The callback runs when the Using block ends, so it reads AppMemory again for
                    ' the after figure.
                    Using stopwatcher As New MailPolicy.Core.Stopwatcher(
                        Sub(sw) Log.Debug($"ClearResourcesIfNeeded: Resources cleared in {sw.TotalSeconds:0.00} sec. Before: {MemoryUsageBefore / 1024.0 / 1024.0:0.000}; after: {AppMemory() / 1024.0 / 1024.0:0.000}")
                        )

                        MemoryUsageBefore = AppMemory()

                        FlushMemory()
                        MainService.CleanLogs()
                        MainService.TryStartMessageUpdaterService()

                    End Using
                Catch ex As Exception
                    ' Errors are logged and swallowed; once FlushMemory has run, a later failure
                    ' still waits a full interval before retrying.
                    Log.[Error]($"ClearResourcesIfNeeded: {ex.Message}")
                End Try

            Finally
                Monitor.Exit(_clearLock)
            End Try
        End If

    End Sub

    Public Shared Sub FlushMemory()
        Try
            ' This actually releases the memory we thought we had given up.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                ' Passing -1 for both sizes asks Windows to trim the working set as far as it can.
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, -1, -1)
            End If
            ' This forces the garbage collector to dispose all the unreachable objects and call any pending finalizers so that
            'static objects with finalizers will also be collected at this point.
            GC.WaitForPendingFinalizers()

            ' This makes sure the memory is actually flushed.
            GC.Collect()
        Catch e As Exception
        Finally
            ' The timestamp is set in Finally, so even a failed flush starts a new interval.
            _lastMemoryFlush = DateTime.Now
        End Try
    End Sub

    Public Shared Function MemoryToString(ByVal value As ULong) As String
        ' The comparisons are strict, so exactly 1048576 bytes prints as "1024.000 Kb".
        If value > (1024 * 1024 * 1024) Then
            Return $"{value / 1024.0 / 1024 / 1024:0.000} Gb"
        ElseIf value > (1024 * 1024) Then
            Return $"{value / 1024.0 / 1024:0.000} Mb"
        Else
            Return $"{value / 1024.0:0.000} Kb"
        End If
    End Function

    Public Shared Function AppMemory() As Long
        Try
            Dim p As Process = Process.GetCurrentProcess()
            ' Any error, such as unavailable counters, falls through to return 0.
            Dim memCounter As New PerformanceCounter("Process", "Working Set - Private", p.ProcessName)
            Return memCounter.RawValue
        Catch ex As Exception
        End Try

        Return 0
    End Function

    Public Shared Function AvailablePhysicalMemory() As ULong
        Try
            Dim memStatus As MEMORYSTATUSEX = New MEMORYSTATUSEX()
            GlobalMemoryStatusEx(memStatus)
            Return memStatus.ullAvailPhys
        Catch ex As Exception
        End Try

        Return 0
    End Function

    Public Shared Function TotalPhysicalMemory() As ULong
        Try
            Dim memStatus As MEMORYSTATUSEX = New MEMORYSTATUSEX()
            GlobalMemoryStatusEx(memStatus)
            Return memStatus.ullTotalPhys
        Catch ex As Exception
        End Try

        Return 0
    End Function

    Private Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (ByVal process As IntPtr, ByVal minimumWorkingSetSize As Integer, ByVal maximumWorkingSetSize As Integer) As Integer

    ''' <summary>
    ''' Sequential layout keeps the native field order, and In/Out copies the filled fields back to
    ''' the caller's object.
    ''' </summary>
    <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Class MEMORYSTATUSEX
        Public dwLength As UInteger
        Public dwMemoryLoad As UInteger
        Public ullTotalPhys As ULong
        Public ullAvailPhys As ULong
        Public ullTotalPageFile As ULong
        Public ullAvailPageFile As ULong
        Public ullTotalVirtual As ULong
        Public ullAvailVirtual As ULong
        Public ullAvailExtendedVirtual As ULong

        Public Sub New()
            ' The native call needs the structure's size in dwLength before it is made.
            Me.dwLength = CType(Marshal.SizeOf(GetType(MEMORYSTATUSEX)), UInteger)
        End Sub

    End Class

    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GlobalMemoryStatusEx(<[In](), Out()> ByVal lpBuffer As MEMORYSTATUSEX) As Boolean
    End Function

End Class
