' An NLog target that appends each event as one XML element to a file under the logs path and
' keeps that file bounded. Write serializes appends under a lock and then calls CleanIfNeeded,
' which rewrites the file without its oldest elements once it grows too large. The file is an XML
' fragment of sibling elements, one per line, so it is read back with fragment conformance.
Imports System.IO
Imports System.Xml

Public Class XmlFileLogTarget
    Inherits NLog.Targets.TargetWithLayout

    ''' <summary>
    ''' Size threshold in bytes, compared with the stream position where a new entry starts.
    ''' NormFileSize is how much is cut from the front once the threshold is passed.
    ''' </summary>
    Public Property MaxFileSize As Integer = 20000

    Public Property NormFileSize As Integer = 10000

    Public Shared Function GetLogFilename(ByVal logName As String) As String
        Return String.Format("{0}\{1}.xml", Settings.LogsPath, logName)
    End Function

    Public Property Filename As String = "Default"

    Private _lock As New Object

    Protected Overrides Sub Write(logEvent As NLog.LogEventInfo)
        SyncLock _lock
            Dim sLogFileName = GetLogFilename(Me.Filename)
            Dim posption As Long
            Try
                Using fileWriter As StreamWriter = File.AppendText(sLogFileName)
                    ' A line break separates entries so each element starts on its own line. After
                    ' it, posption holds the offset where this entry begins.
                    If fileWriter.BaseStream.Position > 0 Then fileWriter.WriteLine()
                    posption = fileWriter.BaseStream.Position
                    Using writer As New XmlTextWriter(fileWriter)
                        writer.WriteStartElement(logEvent.Level.Name)
                        writer.WriteStartAttribute("T")
                        writer.WriteValue(String.Format("{0:yy-MM-dd HH:mm:ss}", logEvent.TimeStamp))
                        writer.WriteEndAttribute()
                        writer.WriteStartAttribute("S")
                        writer.WriteValue(logEvent.LoggerName)
                        writer.WriteEndAttribute()
                        writer.WriteValue(Layout.Render(logEvent))
                        writer.WriteEndElement()
                    End Using
                End Using
            Catch ex As Exception
                Filename = Filename
            Finally
                Try
                    CleanIfNeeded(posption)
                Catch
                End Try
            End Try
        End SyncLock
    End Sub

    Private Sub CleanIfNeeded(size As Long)
        Dim sLogFileName = GetLogFilename(Me.Filename)
        ' Example: with the defaults, an entry starting at 25000 gives newsize 15000, so roughly
        ' the first 15000 bytes of elements are skipped.
        If size < MaxFileSize Then Exit Sub
        Dim newsize = size - NormFileSize
        Dim tmpFile As String = Path.GetTempFileName()
        Try
            Using s As StreamReader = File.OpenText(sLogFileName)
                Using tf As StreamWriter = File.AppendText(tmpFile)
                    Dim readerSettings As New XmlReaderSettings()
                    readerSettings.ConformanceLevel = ConformanceLevel.Fragment
                    Using writer As New XmlTextWriter(tf)
                        Using reader = XmlReader.Create(s, readerSettings)
                            While reader.Read()
                                ' Nameless nodes, such as the whitespace between elements, are
                                ' skipped. The position checked belongs to the underlying stream,
                                ' which runs ahead of the reader because StreamReader reads in
                                ' blocks, so the cut point is approximate.
                                If String.IsNullOrEmpty(reader.Name) OrElse s.BaseStream.Position < newsize Then
                                    Continue While
                                End If
                                writer.WriteNode(reader, False)
                                tf.WriteLine()
                            End While
                        End Using
                    End Using
                End Using
            End Using
            ' The trimmed temp file replaces the log. If anything fails first, the Finally block
            ' deletes the leftover temp file and the original is kept.
            File.Delete(sLogFileName)
            File.Move(tmpFile, sLogFileName)
        Catch ex As Exception
        Finally
            If (File.Exists(tmpFile)) Then File.Delete(tmpFile)
        End Try
    End Sub

End Class
