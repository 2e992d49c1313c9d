Imports System.IO
Imports System.Runtime.Caching
Imports System.Security.Permissions
Imports System.Text

''' <summary>
''' Cached file reads in the process-wide MemoryCache.Default, keyed by the path string exactly as
''' passed. Different spellings of one path become separate entries.
''' </summary>
Public Class cifilecache

  Shared cache As ObjectCache = MemoryCache.Default

#Region "File helpers"
  Public Shared Function ReadAllTextFromCache(sFileToLoad As String, CheckEncoding As Boolean, directEncoding As Encoding) As CiCacheReturn
    Dim returnobject = New CiCacheReturn
    returnobject.FromCache = True
    ' Text, line and byte reads share the path as key. If the stored entry has another type,
    ' TryCast yields Nothing, the file is read again and the entry replaced.
    Dim fileContents As String = TryCast(cache(sFileToLoad), String)
    If fileContents Is Nothing Then
      Dim policy As New CacheItemPolicy()

      Dim filePaths As New List(Of String)()
      filePaths.Add(sFileToLoad)
      ' The entry is evicted when the file changes. HostFileChangeMonitor requires a fully
      ' qualified path.
      policy.ChangeMonitors.Add(New HostFileChangeMonitor(filePaths))

      ' Fetch the file contents.
      Try
      If directEncoding IsNot Nothing Then
        ' An explicit encoding takes precedence, and CheckEncoding is then ignored.
        fileContents = File.ReadAllText(sFileToLoad, directEncoding)
      Else

        If (CheckEncoding = False) Then
          ' Without an encoding, ReadAllText detects a byte order mark and otherwise reads
          ' UTF-8.
          fileContents = File.ReadAllText(sFileToLoad)
        Else
          ' Order matters: the first encoding whose parsed HTML body is non-blank wins. UTF-8
          ' is tried strictly, so a file that is not valid UTF-8 goes on to Default, the system
          ' ANSI code page. Unicode is UTF-16 little-endian.
          Dim encodings As Encoding() = {New UTF8Encoding(False, True), Encoding.Default, Encoding.Unicode}
          For Each encode As Encoding In encodings
            Dim body As String
            ''Try to load the text with an encoding and see if the HTML body is found
            Try
              fileContents = File.ReadAllText(sFileToLoad, encode)
              body = HtmlHelper.GetBody(fileContents)
              If (Not String.IsNullOrWhiteSpace(body)) Then
                'HTML body  can be read successfully with the current encoding
                Dim htmlEncoding = HtmlHelper.GetHtmlCharsetEncoding(fileContents)
                If (htmlEncoding IsNot Nothing) Then
                  ' A charset declared in the HTML overrides the probed encoding, and the file
                  ' is read once more.
                  fileContents = File.ReadAllText(sFileToLoad, htmlEncoding)
                End If
                Exit For
              End If
            Catch ex As Exception
              'An error occurred. Try again with next encoding
            End Try

            'Reset text value for the next encoding
            fileContents = String.Empty
          Next
        End If

      End If
      Catch
        policy.ChangeMonitors(0).Dispose()
        Throw
      End Try

      ' If no encoding produced a body, an empty string is cached and returned. A failing disk
      ' read throws before this point, so nothing is cached.
      cache.Set(sFileToLoad, fileContents, policy)
      returnobject.FromCache = False
    End If


    returnobject.ContentString = fileContents

    Return returnobject
  End Function
  Public Shared Function ReadAllLinesFromCache(sFileToLoad As String) As CiCacheReturn
    Dim returnobject = New CiCacheReturn
    returnobject.FromCache = True
    Dim fileContentsArray As String() = TryCast(cache(sFileToLoad), String())
    If fileContentsArray Is Nothing Then
      Dim policy As New CacheItemPolicy()

      Dim filePaths As New List(Of String)()
      filePaths.Add(sFileToLoad)
      policy.ChangeMonitors.Add(New HostFileChangeMonitor(filePaths))

      ' Fetch the file contents.

      Try
        fileContentsArray = File.ReadAllLines(sFileToLoad)
      Catch
        policy.ChangeMonitors(0).Dispose()
        Throw
      End Try

      cache.Set(sFileToLoad, fileContentsArray, policy)
      returnobject.FromCache = False
    End If

    returnobject.ContentStringArray = fileContentsArray
    Return returnobject
  End Function

  Public Shared Function ReadAllBytesFromCache(sFileToLoad As String) As CiCacheReturn
    Dim returnobject = New CiCacheReturn
    returnobject.FromCache = True
    Dim fileContentByte As Byte() = TryCast(cache(sFileToLoad), Byte())
    If fileContentByte Is Nothing Then
      Dim policy As New CacheItemPolicy()

      Dim filePaths As New List(Of String)()
      filePaths.Add(sFileToLoad)
      policy.ChangeMonitors.Add(New HostFileChangeMonitor(filePaths))

      ' Fetch the file contents.

      Try
        fileContentByte = File.ReadAllBytes(sFileToLoad)
      Catch
        policy.ChangeMonitors(0).Dispose()
        Throw
      End Try

      cache.Set(sFileToLoad, fileContentByte, policy)
      returnobject.FromCache = False
    End If

    returnobject.ContentByte = fileContentByte
    Return returnobject
  End Function


#End Region

End Class
