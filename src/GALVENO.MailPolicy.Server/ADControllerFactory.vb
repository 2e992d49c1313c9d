' Keeps one shared Active Directory cache for every ADController this factory hands out, and keeps
' that cache saved on disk as zip files. The shared constructor loads the newest zip once, but
' only if its version entry matches ADController.MD5. Each GetADController call goes through
' CheckAdController, which starts a background check without waiting for it. That check starts or
' restarts a single shared background worker once the last full read is older than the update
' period. The worker re-reads all users, org units and groups, drops stale entries and writes a
' new zip. It then deletes the older zips.
Imports System.IO
Imports System.Threading
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging
Imports ICSharpCode.SharpZipLib.Zip
Imports GALVENO.MailPolicy.AdministrationConsole.Controls
Imports GALVENO.MailPolicy.Core
Imports ICSharpCode.SharpZipLib.Core
Imports ServiceStack.Common

Public Class ADControllerFactory
    Implements IADControllerFactory
    ''' <summary>
    ''' All members are Shared, so every factory instance uses the same cache, timestamps and
    ''' worker.
    ''' </summary>
    Private Shared Log As ILogger = LogManager.GetLogger("ADControllerFactory")

    ''' <summary>
    ''' Every controller returned by this factory is pointed at this instance, and the background
    ''' update replaces it when a full read finishes.
    ''' </summary>
    Private Shared _adCache As New ADCache()
    ''' <summary>
    ''' Time of the last full read, compared with CacheUpdaterTimeMinutes. DateTime.MinValue makes
    ''' the next check see a huge age and start an update.
    ''' </summary>
    Private Shared _lastFullReadCache As DateTime = DateTime.MinValue

    Private Const cacheInnerFileName As String = "cache.json"

    ''' <summary>
    ''' Runs once, before the class is first used, so the disk cache is loaded before any controller
    ''' is handed out.
    ''' </summary>
    Shared Sub New()
        LoadAdControllerCache()
    End Sub

    ''' <summary>
    ''' Any failure is only logged, which leaves the cache empty and _lastFullReadCache at MinValue,
    ''' so the first update check starts a full read.
    ''' </summary>
    Private Shared Sub LoadAdControllerCache()
        Try
            DeleteOldFiles()

            Dim filesSearched = GetCacheFilesSorted()

            If (filesSearched.Count > 0) Then
                ' The list is sorted newest first, so index 0 is the most recent cache file.
                Dim last As FileInfo = filesSearched(0)
                Using z As FileStream = System.IO.File.OpenRead(last.FullName)
                    Using b As ZipFile = New ZipFile(z)
                        Using reader As StreamReader = New StreamReader(b.GetInputStream(b.GetEntry("cache.version")))
                            Dim cacheVersion = reader.ReadToEnd()
                            ' A cache written with a different ADController.MD5 is ignored rather
                            ' than loaded, and the full update that follows builds a matching
                            ' cache.
                            If cacheVersion <> ADController.MD5 Then
                                _lastFullReadCache = DateTime.MinValue
                                Log.Info("New GALVENO-Mail-Policy Core version detected. Active Directory Cache needs to be updated. Cache update should start shortly.")
                                Return
                            End If
                        End Using

                        _adCache.LoadFromJson(b.GetInputStream(b.GetEntry(cacheInnerFileName)))

                        ' The file's write time is used instead of the load time, so a cache saved
                        ' 40 minutes ago with a 30-minute period is already due for update.
                        _lastFullReadCache = last.LastWriteTime
                        ADCache.Loaded = True
                    End Using
                End Using
            End If

        Catch ex As Exception
            Log.[Error](ex, "Failed to load Active Directory Cache")
        End Try
    End Sub

    ''' <summary>
    ''' Removes files with fixed names left in ProgramDataPath, and every matching cache file except
    ''' the newest one.
    ''' </summary>
    Private Shared Sub DeleteOldFiles()
        Dim fileName As String
        fileName = String.Format("{0}\adcache.bin", Settings.ProgramDataPath)

        If IO.File.Exists(fileName) Then
            Log.Info($"LoadAdControllerCache: Old binary cache file found at {fileName}. Try delete.")
            Try
                IO.File.Delete(fileName)
            Catch ex As Exception
                Log.Error($"LoadAdControllerCache: Error deleting old binary cache file. {ex.Message}")
            End Try
        End If

        fileName = String.Format("{0}\adcachejson.bin", Settings.ProgramDataPath)
        If IO.File.Exists(fileName) Then
            Log.Info($"LoadAdControllerCache: Old json cache file found at {fileName}. Try delete.")
            Try
                IO.File.Delete(fileName)
            Catch ex As Exception
                Log.Error($"LoadAdControllerCache: Error deleting old json cache file. {ex.Message}")
            End Try
        End If

        fileName = String.Format("{0}\adcache_fullupdate.time", Settings.ProgramDataPath)
        If IO.File.Exists(fileName) Then
            Log.Info($"LoadAdControllerCache: Found {fileName}. Try delete.")
            Try
                IO.File.Delete(fileName)
            Catch ex As Exception
                Log.Error($"LoadAdControllerCache: Error deleting {fileName}. {ex.Message}")
            End Try
        End If

        ' Skip(1) spares the newest file because GetCacheFilesSorted orders by LastWriteTime,
        ' newest first.
        Dim filesToDelete As List(Of IO.FileInfo) = GetCacheFilesSorted.Skip(1).ToList()
        If (filesToDelete.Count > 0) Then
            Log.Debug($"DeleteOldFiles: {filesToDelete.Count} old cache files found. Remove all but latest.")
            DeleteFiles(filesToDelete)
        End If
    End Sub

    ''' <summary>
    ''' A missing or unreadable directory is logged and gives an empty list, so callers treat it as
    ''' "no cache file".
    ''' </summary>
    Private Shared Function GetCacheFilesSorted() As List(Of IO.FileInfo)
        GetCacheFilesSorted = New List(Of IO.FileInfo)

        Try
            Dim filesSearched = (New IO.DirectoryInfo(Settings.AdCacheFileDirectory)).GetFiles(Settings.AdCacheFileSearchPattern)
            GetCacheFilesSorted = filesSearched.OrderByDescending(Function(f) f.LastWriteTime).ToList()
        Catch e As Exception
            Log.Error("GetCacheFilesSorted:", e)
        End Try

        Return GetCacheFilesSorted
    End Function

    ''' <summary>
    ''' A file that can't be deleted is logged, and the loop goes on to the next one.
    ''' </summary>
    Private Shared Sub DeleteFiles(filesToDelete As List(Of IO.FileInfo))
        For Each file In filesToDelete
            Try
                Log.Debug($"DeleteFiles: Try delete file {file.FullName}")
                IO.File.Delete(file.FullName)
            Catch ex As Exception
                Log.Error($"DeleteFiles: Error deleting file {file.FullName}. {ex.Message}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Builds the whole zip in memory first, with a "cache.json" entry holding the serialized cache
    ''' and a "cache.version" entry holding ADController.MD5 in ASCII. It then copies the zip into
    ''' the file named by Settings.AdCacheFilename(Now). Errors are logged and rethrown, so the
    ''' update in CacheUpdate_DoWork stops before it deletes old files or moves _lastFullReadCache.
    ''' </summary>
    Private Shared Sub SaveAdControllerCache()
        Dim result = Settings.AdCacheFilename(Now)

        Try
            Using stream As MemoryStream = New MemoryStream()
                Dim outZip As ZipOutputStream = New ZipOutputStream(stream)
                outZip.SetLevel(9)
                Dim zipEntry As ZipEntry = New ZipEntry(cacheInnerFileName)

                Using inputStream As MemoryStream = New MemoryStream()
                    Using sw As StreamWriter = New StreamWriter(inputStream)
                        _adCache.SerializeJson(sw)
                        sw.Flush()

                        ' The writer leaves the stream at its end, so it must be rewound or the
                        ' entry would be empty.
                        inputStream.Position = 0
                        zipEntry.DateTime = DateTime.Now
                        outZip.PutNextEntry(zipEntry)

                        Dim buffer = New Byte(4096) {}
                        StreamUtils.Copy(inputStream, outZip, buffer)
                        outZip.CloseEntry()
                    End Using
                End Using

                zipEntry = New ZipEntry("cache.version") With {.DateTime = DateTime.Now}
                outZip.PutNextEntry(zipEntry)
                outZip.Write(System.Text.Encoding.ASCII.GetBytes(ADController.MD5), 0, System.Text.Encoding.ASCII.GetBytes(ADController.MD5).Length)
                outZip.CloseEntry()

                ' Without this, Close would also close the MemoryStream, which is still read below
                ' to write the file.
                outZip.IsStreamOwner = False
                outZip.Close()

                Using fileStream As FileStream = New FileStream(result, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                    ' The zip is complete only after outZip.Close, so the rewind and copy must
                    ' come after it.
                    stream.Position = 0
                    stream.WriteTo(fileStream)
                End Using
            End Using
            Log.Info($"SaveAdControllerCache: Active Directory Cache successfully was saved to {result}.")
        Catch ex As Exception
            Log.[Error](ex, "SaveAdControllerCache: Failed to save Active Directory Cache.")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' When SchemaMachine is set, its name is first resolved through DNS. A name that can't be
    ''' resolved throws there, before any controller is built. The name is then passed as the only
    ''' server. Both paths share the cache and start the update check through CheckAdController.
    ''' </summary>
    Public Function GetADController() As ADController Implements IADControllerFactory.GetADController
        Dim result As ADController
        If (Not String.IsNullOrEmpty(Settings.Instance.SchemaMachine)) Then
            Dim adress As System.Net.IPHostEntry
            adress = System.Net.Dns.GetHostEntry(Settings.Instance.SchemaMachine)
            result = ADController.GetAdController(Settings.Instance.SchemaUserDomain, Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword, _adCache, {Settings.Instance.SchemaMachine})
        Else
            result = ADController.GetAdController(Settings.Instance.SchemaUserDomain, Settings.Instance.SchemaUser, Settings.Instance.SchemaUserPassword, _adCache)
        End If

        CheckAdController(result)

        Return result
    End Function

    ''' <summary>
    ''' Returns True only if both the Exchange server lookup and the user lookup finish without an
    ''' exception. It uses a new, empty ADCache so the shared cache isn't touched.
    ''' </summary>
    Public Function TryConnect(user As String, password As String, domain As String) As Boolean Implements IADControllerFactory.TryConnect
        Try
            Dim controller As ADController = ADController.GetAdController(domain, user, password, New ADCache())
            controller.GetDomainExchangeServers()
            Dim user1 As ADUser = controller.GetUserBysamAccountName(user)
            Return True
        Catch e As Exception
            Log.Warn(e, "Failed on attempt to connect to Active Directory")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forces the shared cache onto the controller and applies the cache-only setting. The update
    ''' check is started on the thread pool and not awaited, so this returns at once.
    ''' </summary>
    Public Sub CheckAdController(result As ADController) Implements IADControllerFactory.CheckAdController
        If (Not result.ADCache Is _adCache) Then
            result.ADCache = _adCache
        End If

        If Settings.Instance.UseADCacheOnly Then
            result.UseCacheOnly = True
        End If

        Task.Run(Function() Me.CheckCacheToBeUpdated(result))
    End Sub

    ''' <summary>
    ''' Together with _checkIsRunning, this limits the update check to one run at a time, and to at
    ''' most one run every 20 seconds.
    ''' </summary>
    Private Shared _lastCheckCacheToBeUpdated As DateTime = DateTime.MinValue
    Private Shared _checkIsRunning As Integer = 0
    Private Async Function CheckCacheToBeUpdated(result As ADController) As Task
        ' The 20-second test comes first. Because of OrElse, the flag is set to 1 only when that
        ' test passes, and the Finally block clears it again.
        If ((DateTime.Now.Subtract(_lastCheckCacheToBeUpdated).TotalSeconds < 20) OrElse Interlocked.CompareExchange(_checkIsRunning, 1, 0) <> 0) Then
            Return
        End If

        Try
            ' The period is clamped to at least 30 minutes, and the clamped value is written back
            ' into the settings.
            If Settings.Instance.CacheUpdaterTimeMinutes < 30 Then
                Settings.Instance.CacheUpdaterTimeMinutes = 30
            End If

            Dim cacheUpdatePeriod = Settings.Instance.CacheUpdaterTimeMinutes
            Dim needUpdate As Boolean = DateTime.Now.Subtract(_lastFullReadCache).TotalMinutes > cacheUpdatePeriod
            If Not needUpdate Then
                ' Even a fresh read counts as stale when no cache file exists on disk.
                needUpdate = GetCacheFilesSorted.Count <= 0
            End If
            Log.Debug($"Need update Active Directory Cache: {needUpdate}. CacheUpdatePeriod:{cacheUpdatePeriod} mins. LastFullReadCache:{DateTime.Now.Subtract(_lastFullReadCache).TotalMinutes:0.0} mins")

            If (needUpdate) Then
                ' The background work runs on a clone, so it doesn't share the caller's
                ' controller. CacheUpdate_DoWork still points the clone at the shared cache.
                Dim adControllerClone As ADController = result.Clone()
                If _cacheUpdate Is Nothing Then
                    Dim t = New AbortableBackgroundWorker
                    t.WorkerSupportsCancellation = True
                    _cacheUpdate = t
                    AddHandler _cacheUpdate.DoWork, AddressOf CacheUpdate_DoWork
                    _cacheUpdate.RunWorkerAsync(adControllerClone)
                    ' The delay keeps _checkIsRunning set for a second after the worker starts.
                    Await Task.Delay(1000)
                Else
                    If _cacheUpdate.IsBusy Then
                        ' With a 30-minute period, a run still busy after 90 minutes is aborted.
                        ' _cacheUpdate is then set to Nothing, so the next check creates a new
                        ' worker. No new run is started in this pass.
                        If DateTime.Now.Subtract(_cacheUpdate.StartTime).TotalMinutes > cacheUpdatePeriod * 3 Then
                            Log.Warn($"Cache update process is busy {DateTime.Now.Subtract(_cacheUpdate.StartTime).TotalSeconds:0.00} sec. Restarting update")
                            Try
                                RemoveHandler _cacheUpdate.DoWork, AddressOf CacheUpdate_DoWork
                                _cacheUpdate.Abort()
                                _cacheUpdate.Dispose()
                            Catch ex As Exception
                                Log.Error(ex, "Error on abourt cache update")
                            Finally
                                _cacheUpdate = Nothing
                            End Try
                        End If
                    Else
                        ' An idle worker is reused with the new clone rather than created again.
                        _cacheUpdate.RunWorkerAsync(adControllerClone)
                        Await Task.Delay(1000)
                    End If
                End If

            End If

        Catch ex As Exception
            Log.[Error](ex, "CheckCacheToBeUpdated Failed:")

            ' After any failure the worker is torn down and cleared, so the next check starts from
            ' scratch.
            If (_cacheUpdate IsNot Nothing) Then
                Try
                    RemoveHandler _cacheUpdate.DoWork, AddressOf CacheUpdate_DoWork
                    _cacheUpdate.Abort()
                    _cacheUpdate.Dispose()
                Catch ex1 As Exception
                    Log.Error(ex1, "Error on abourt cache update")
                Finally
                    _cacheUpdate = Nothing
                End Try
            End If
        Finally
            _lastCheckCacheToBeUpdated = DateTime.Now
            ' Volatile.Write makes the cleared flag visible to the next CompareExchange on another
            ' thread.
            Volatile.Write(_checkIsRunning, 0)
        End Try
    End Function

    Private Shared _cacheUpdate As AbortableBackgroundWorker = Nothing
    Public ReadOnly Property IsCacheUpdateRunning As Boolean Implements IADControllerFactory.IsCacheUpdateRunning
        Get
            ' False both before the first worker exists and after one has been aborted and
            ' cleared.
            Return Not _cacheUpdate Is Nothing AndAlso _cacheUpdate.IsBusy
        End Get
    End Property

    ''' <summary>
    ''' Counts loaded and failed users, org units and groups, and logs them with the total time when
    ''' the Stopwatcher is disposed. Any exception is logged and the update is dropped. The old
    ''' cache files stay on disk, and _lastFullReadCache keeps its old value.
    ''' </summary>
    Private Shared Sub CacheUpdate_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim usersLoaded As Integer = 0
        Dim usersFailed As Integer = 0
        Dim groupsLoaded As Integer = 0
        Dim groupsFailed As Integer = 0
        Dim ousLoaded As Integer = 0
        Dim ousFailed As Integer = 0

        Using stopwatch As Stopwatcher = New Stopwatcher(
            Sub(sw)
                Log.Info($"Full Active Directory Cache update time:{sw.Elapsed.TotalSeconds:0.00} sec. Users loaded:{usersLoaded}. Users failed:{usersFailed}. Groups loaded:{groupsLoaded}. Groups failed:{groupsFailed}. OUs loaded:{ousLoaded}. OUs failed:{ousFailed}.")
            End Sub)

            Try
                Log.Debug("Starting full update Active Directory Cache in background thread")
                Dim controller As ADController = CType(e.Argument, ADController)
                controller.ADCache = _adCache

                ' Makes ThrowTestErrorIfNeeded read the force-error file again once per update
                ' run.
                _throwTestErrorCheckAgain = True

                ' Starts with every key in the cache, and each object read removes its own key.
                ' What remains are entries that were not seen in this run.
                Dim keys = controller.ADCache.GetKeys()

                controller.GetAllUsers(
                    Sub(obj)
                        ThrowTestErrorIfNeeded()
                        usersLoaded = usersLoaded + 1
                        keys.Remove(controller.ADCache.GetKey(obj))
                    End Sub,
                    Sub(sr, ex)
                        usersFailed = usersFailed + 1
                    End Sub)

                controller.GetAllOrgUnits(
                    Sub(obj)
                        ThrowTestErrorIfNeeded()
                        ousLoaded = ousLoaded + 1
                        keys.Remove(controller.ADCache.GetKey(obj))
                    End Sub,
                    Sub(sr, ex)
                        ousFailed = ousFailed + 1
                    End Sub)

                controller.GetAllGroups(
                    Sub(obj)
                        ThrowTestErrorIfNeeded()
                        groupsLoaded = groupsLoaded + 1
                        keys.Remove(controller.ADCache.GetKey(obj))
                    End Sub,
                    Sub(sr, ex)
                        groupsFailed = groupsFailed + 1
                    End Sub
                    )

                'If all users reloaded successful - delete old objects from cache
                If (usersFailed = 0 AndAlso ousFailed = 0 AndAlso groupsFailed = 0) Then
                    ' Stale keys are collected first and removed in a second loop, so the cache
                    ' isn't changed while the keys are being scanned.
                    Dim forDelete As HashSet(Of String) = New HashSet(Of String)
                    For Each hash In keys.ToList
                        Try
                            Dim adObject As Dictionary(Of String, Object) = Nothing
                            If (controller.ADCache.TryGetFromCache(hash, adObject)) Then
                                Dim objectClass As IEnumerable(Of Object) = adObject.Item("objectClass")
                                ' The condition works out to user, group or org unit. Stale
                                ' entries of any other object class stay in the cache.
                                If Not (Not ADUser.IsUser(objectClass) AndAlso Not ADGroup.IsGroup(objectClass)) OrElse ADOrganizationalUnit.IsOrganizationalUnit(objectClass) Then
                                    forDelete.Add(hash)
                                End If
                            Else
                                Continue For
                            End If
                        Catch ex As Exception
                        End Try
                    Next

                    Log.Debug($"Cache reloaded without errors. {forDelete.Count} item(s) to deleted from cache.")
                    If forDelete.Any Then
                        For Each itemKey In forDelete
                            Try
                                Dim removed As Dictionary(Of String, Object) = Nothing
                                If (controller.ADCache.TryRemoveFromCache(itemKey, removed)) Then
                                    Log.Debug($"Removed item from cache: {removed.GetValueOrDefault("distinguishedName")}")
                                Else
                                    Log.Debug($"Item with GUID {itemKey} was not removed from cache.")
                                End If
                            Catch ex As Exception
                                Log.Error($"Error removing item (GUID: {itemKey}) from cache.")
                            End Try
                        Next
                    End If
                End If

                ' Publishes the updated cache as the shared instance, and ExternalEmails is
                ' emptied before it is saved.
                _adCache = controller.ADCache
                _adCache.ExternalEmails.Clear()

                ' The old files are listed before the save, so the new file is not among them and
                ' only older ones are deleted.
                Dim oldFiles As List(Of IO.FileInfo) = GetCacheFilesSorted()
                SaveAdControllerCache()
                If oldFiles.Count > 0 Then
                    DeleteFiles(oldFiles)
                End If

                ' Set only after a successful save, which restarts the update period from now.
                _lastFullReadCache = DateTime.Now
                ADCache.Loaded = True

                Log.Info("Active Directory Cache updated")
            Catch ex As Exception
                Log.[Error](ex, "Failed to full Active Directory Cache update ")
            End Try
        End Using
    End Sub

    Private Shared _throwTestErrorCheck As Boolean = False
    Private Shared _throwTestErrorCheckAgain As Boolean = False
    Private Shared _throwTestErrorCounter As Integer = 0

    ''' <summary>
    ''' Throws from inside the per-object read callbacks so failures can be tested. At the start of
    ''' each run it reads an integer N from Settings.AdForceErrorFile. An unparsable file is logged
    ''' and skips the whole check for that call. After that, it throws whenever
    ''' ADController.AdReadCounter is a multiple of N. For example, with N = 100 it throws at
    ''' counter values 100, 200 and so on.
    ''' </summary>
    Private Shared Sub ThrowTestErrorIfNeeded()
        If Not (_throwTestErrorCheck OrElse _throwTestErrorCheckAgain) Then
            Return
        End If

        Dim throwError As Boolean
        If _throwTestErrorCheckAgain Then
            _throwTestErrorCheckAgain = False
            _throwTestErrorCheck = False
            _throwTestErrorCounter = 0
            If (System.IO.File.Exists(Settings.AdForceErrorFile)) Then
                Try
                    Dim throwCounter As Integer = Integer.Parse(System.IO.File.ReadAllText(Settings.AdForceErrorFile))
                    ' Zero or a negative value turns the forced errors off for this run.
                    If (throwCounter > 0) Then
                        _throwTestErrorCounter = throwCounter
                        _throwTestErrorCheck = True
                    End If
                Catch ex As Exception
                    Log.Error($"ThrowTestErrorIfNeeded: Error on checking dependency {ex.Message}")
                    Return
                End Try
            End If
        End If


        Try
            throwError = _throwTestErrorCheck AndAlso _throwTestErrorCounter > 0 AndAlso (ADController.AdReadCounter Mod _throwTestErrorCounter = 0)
        Catch ex As Exception
            Log.Error($"ThrowTestErrorIfNeeded: Error on checking to throw random error {ex.Message}")
            Return
        End Try

        If throwError Then
            Throw New Exception($"Test error on read of every {_throwTestErrorCounter} item.")
        End If
    End Sub
End Class
