Imports System.IO

''' <summary>
''' The server database: message counters (total, last hour, last 24 hours) and the log table, kept
''' as tab-separated lines (kind, time, text) in ServerDb.txt in the settings folder.
''' </summary>
Public Class ServerDb
    ''' <summary>
    ''' Shared lock around every file access, so a count never reads a half-written line and Reset's
    ''' read, filter and rewrite cannot interleave with an Append. It only orders callers inside
    ''' this process.
    ''' </summary>
    Private Shared ReadOnly _syncRoot As New Object
    Private Const LogKind As String = "Log"

    Private Shared ReadOnly Property DbFile As String
        Get
            Return Path.Combine(Settings.SettingsPath, "ServerDb.txt")
        End Get
    End Property

    ''' <summary>
    ''' Each record is one line: kind, a tab, the time in round-trip "o" form, a tab, then the text.
    ''' Tabs, CR and LF in the text become spaces, so a record never spills into another field or
    ''' line, which Count's split by tab relies on.
    ''' </summary>
    Private Shared Sub Append(kind As String, time As Date, Optional text As String = "")
        SyncLock _syncRoot
            File.AppendAllText(DbFile, String.Join(vbTab, kind, time.ToString("o"), text.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")) & vbLf)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rescans the whole file on every call and counts lines whose first field equals kind and
    ''' whose time is at or after since; a missing file counts 0. RoundtripKind reads the "o" form
    ''' back as written, so a local 10:00 record compared at 10:30 against Date.Now.AddHours(-1)
    ''' falls inside the hour.
    ''' </summary>
    Private Shared Function Count(kind As String, since As Date) As Long
        SyncLock _syncRoot
            If Not File.Exists(DbFile) Then Return 0
            Return File.ReadLines(DbFile).Select(Function(l) l.Split(CChar(vbTab))).LongCount(Function(f) f(0) = kind AndAlso Date.Parse(f(1), Nothing, Globalization.DateTimeStyles.RoundtripKind) >= since)
        End SyncLock
    End Function

    ''' <summary>
    ''' Log entries share the file and line format with the counters under the kind "Log"; for
    ''' example source "Queue", level 2 and text "x" are stored as "Queue [2] x".
    ''' </summary>
    Public Shared Sub WriteLog(source As String, time As Date, level As Short, text As String)
        Append(LogKind, time, source & " [" & level & "] " & text)
    End Sub

    ''' <summary>
    ''' Clears the counters; the log stays.
    ''' </summary>
    Public Shared Sub Reset()
        SyncLock _syncRoot
            ' Keeps only lines beginning with "Log" plus a tab and drops every other kind,
            ' whatever its name. Holding the lock across the read and the rewrite keeps an Append
            ' from landing between them and being lost.
            If File.Exists(DbFile) Then File.WriteAllLines(DbFile, File.ReadAllLines(DbFile).Where(Function(l) l.StartsWith(LogKind & vbTab)))
        End SyncLock
    End Sub

    Public Shared Sub IncrementProcessedMessageCounter(time As Date)
        ' Date.MinValue means no time was given and is replaced by now. Any other time is stored
        ' as passed, so a time older than an hour or a day falls outside the windowed counts.
        Append("Processed", If(time = Date.MinValue, Date.Now, time))
    End Sub

    Public Shared Sub IncrementSkippedMessagesCounter()
        Append("Skipped", Date.Now)
    End Sub

    Public Shared Sub IncrementSentMessagesCounter()
        Append("Sent", Date.Now)
    End Sub

    ''' <summary>
    ''' Date.MinValue as the bound counts every line of the kind; the Hour and 24Hour variants count
    ''' from Date.Now minus one hour or one day.
    ''' </summary>
    Public Shared ReadOnly Property Processed As Long
        Get
            Return Count("Processed", Date.MinValue)
        End Get
    End Property
    Public Shared ReadOnly Property ProcessedHour As Long
        Get
            Return Count("Processed", Date.Now.AddHours(-1))
        End Get
    End Property
    Public Shared ReadOnly Property Processed24Hour As Long
        Get
            Return Count("Processed", Date.Now.AddDays(-1))
        End Get
    End Property
    Public Shared ReadOnly Property Failed As Long
        Get
            Return Count("Failed", Date.MinValue)
        End Get
    End Property
    Public Shared ReadOnly Property FailedHour As Long
        Get
            Return Count("Failed", Date.Now.AddHours(-1))
        End Get
    End Property
    Public Shared ReadOnly Property Failed24Hour As Long
        Get
            Return Count("Failed", Date.Now.AddDays(-1))
        End Get
    End Property
    Public Shared ReadOnly Property Skipped As Long
        Get
            Return Count("Skipped", Date.MinValue)
        End Get
    End Property
    Public Shared ReadOnly Property SkippedHour As Long
        Get
            Return Count("Skipped", Date.Now.AddHours(-1))
        End Get
    End Property
    Public Shared ReadOnly Property Skipped24Hour As Long
        Get
            Return Count("Skipped", Date.Now.AddDays(-1))
        End Get
    End Property
End Class
