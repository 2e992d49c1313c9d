Imports System
Imports System.ServiceProcess
Imports System.Timers
Imports System.Diagnostics
Imports System.Environment
Imports System.IO
Imports System.Net.Mail


Module modEventLog

    ''' <summary>
    ''' Set to True before the registry is read, so the LogEvents lookup runs at most once per
    ''' process even when it throws.
    ''' </summary>
    Public RKalreadyChecked As Boolean = False
    ''' <summary>
    ''' Stopped when an entry arrives and restarted after it, so the elapsed ticks and milliseconds
    ''' written to the debug files measure the time since the previous entry.
    ''' </summary>
    Public watch As New Stopwatch

    Public Sub WriteToEventLog(ByVal Entry As String)
        ' Shorthand for an Information entry in the Application log, with the product name as the
        ' source.
        WriteToEventLog(Entry, Application.ProductName, EventLogEntryType.Information, "Application")

    End Sub

    Public Sub WriteToEventLog(ByVal Entry As String, ByVal AppName As String, ByVal EventType As EventLogEntryType, ByVal LogName As String)
        ' Error entries go into ErrArray before any of the suppression checks below, so they are
        ' kept even when logging is turned off. When ErrArray is Nothing, a one-element array is
        ' created; otherwise it grows by one, e.g. length 2 becomes 3 and the entry lands at index
        ' 2.
        If EventType = EventLogEntryType.Error Then
            If ErrArray Is Nothing Then
                ReDim Preserve ErrArray(0)
                ErrArray(ErrArray.Length - 1) = Entry
            Else
                ReDim Preserve ErrArray(ErrArray.Length)
                ErrArray(ErrArray.Length - 1) = Entry
            End If
        End If
        If INI_NoLog = True Then Exit Sub
        If noInfoLog = True AndAlso Not EventType = EventLogEntryType.Error Then Exit Sub
        ' With DebugOnlyErrors, Information entries are dropped except the startup line (a
        ' case-insensitive prefix match); Warning and Error entries still pass.
        If DebugOnlyErrors = True AndAlso Not Entry.ToLower.StartsWith("GALVENO-Sign started on".ToLower) AndAlso EventType = EventLogEntryType.Information Then Exit Sub


        If Not RKalreadyChecked Then
            RKalreadyChecked = True
            Try

                Dim mRK As Microsoft.Win32.RegistryKey
                mRK = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\ci-solution\ci-sign\", False)
                If Not mRK Is Nothing Then
                    Try
                        ' A LogEvents value of "0" sets noInfoLog, which silences non-error
                        ' entries for this call and every later one. A missing value makes
                        ' ToString throw; the outer Catch swallows that and leaves noInfoLog
                        ' unchanged.
                        Dim SetInfoLog As String = mRK.GetValue("LogEvents").ToString()
                        If SetInfoLog = "0" Then
                            noInfoLog = True
                            If Not EventType = EventLogEntryType.Error Then Exit Sub
                        End If
                    Finally
                        ' Runs even on the Exit Sub above, so the key is closed on every path.
                        mRK.Close()
                    End Try
                End If
            Catch ex As Exception

            End Try
        End If


        ' In mail mode, entries only accumulate in myEMailMessageBody as "type --- time --- user
        ' --- text" lines, and myErrorValue_Error records that an error occurred; nothing reaches
        ' the files or the event log.
        If INI_MailLogsOverMail = True Then
            Try
                If EventType = EventLogEntryType.Error Then myErrorValue_Error = True
                myEMailMessageBody = myEMailMessageBody & Environment.NewLine & EventType.ToString & " --- " & Now & " --- " & CurrentUser.sAMAccountName & " --- " & Entry
            Catch of_ex As Exception
                MessageBox.Show(of_ex.ToString, "Fehler beim Erstellen des Logfile für E-Mail", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try


        Else


            If ShowMessageBoxOnMessage Then

                MessageBox.Show(EventType.ToString & " --- " & Now & " --- " & CurrentUser.sAMAccountName & " --- " & Entry)
            Else
                ' Stopping here freezes the elapsed values, so both debug files get the same
                ' figures.
                If watch.IsRunning Then watch.Stop()
                ' Buffered entries are written to disk later by WriteOutLog.
                sLog.Add(EventType.ToString & " | " & Now & " | " & CurrentUser.sAMAccountName & " | " & Entry)
                ' Only with ForceDebug is the entry appended at once; WriteOutLog then exits
                ' early, so entries are not written twice.
                If Not InternLogFile = String.Empty AndAlso ForceDebug Then
                    Try
                        Dim fi As New System.IO.FileInfo(InternLogFile)
                        Using sw As IO.StreamWriter = fi.AppendText
                            sw.Write(EventType.ToString & " | " & Now & " (" & watch.ElapsedTicks & " - " & watch.ElapsedMilliseconds & ") | " & CurrentUser.sAMAccountName & " | " & Entry)
                            sw.Write(Environment.NewLine)
                        End Using
                    Catch ex As Exception
                    End Try

                End If
                If Not LogFile = String.Empty AndAlso ForceDebug Then
                    Try
                        Dim fi As New System.IO.FileInfo(LogFile)
                        Using sw As IO.StreamWriter = fi.AppendText
                            sw.Write(EventType.ToString & " | " & Now & " (" & watch.ElapsedTicks & " - " & watch.ElapsedMilliseconds & ") | " & CurrentUser.sAMAccountName & " | " & Entry)
                            sw.Write(Environment.NewLine)
                        End Using
                    Catch ex As Exception
                    End Try

                End If
                ' StartNew replaces the stopwatch, so the next entry's elapsed time counts from
                ' here.
                watch = Stopwatch.StartNew
                Dim aEventLog As New EventLog
                ' Any failure while creating the source or writing the entry is swallowed, so
                ' logging never throws to the caller; Finally disposes the EventLog either way.
                Try
                    If Not EventLog.SourceExists(AppName) Then
                        EventLog.CreateEventSource(AppName, LogName)
                    End If
                    aEventLog.Source = AppName
                    ' The source is registered even when EventVwr is False; only the write itself
                    ' is conditional.
                    If EventVwr Then aEventLog.WriteEntry(Entry & " / Ver. " & Application.ProductVersion, EventType)
                Catch ex As Exception
                Finally
                    aEventLog.Dispose()
                End Try

            End If

        End If
    End Sub


    ''' <summary>
    ''' Appends the whole sLog buffer to each configured file. sLog is not cleared, so a second call
    ''' writes the same entries again.
    ''' </summary>
    Public Sub WriteOutLog()
        If ForceDebug Then Exit Sub
        If Not InternLogFile = String.Empty Then
            Try
                Dim fi As New System.IO.FileInfo(InternLogFile)
                Using sw As IO.StreamWriter = fi.AppendText

                    For i = 0 To sLog.Count - 1
                        sw.Write(sLog.Item(i))
                        sw.Write(Environment.NewLine)
                    Next

                End Using
            Catch ex As Exception
            End Try

        End If
        If Not LogFile = String.Empty Then
            Try
                Dim fi As New System.IO.FileInfo(LogFile)
                Using sw As IO.StreamWriter = fi.AppendText

                    For i = 0 To sLog.Count - 1
                        sw.Write(sLog.Item(i))
                        sw.Write(Environment.NewLine)
                    Next

                End Using
            Catch ex As Exception
            End Try

        End If
    End Sub

End Module
