Imports System.IO
Imports System.ServiceProcess

Module Module1
    ''' <summary>Alternate LDAP search roots; empty means the domain's own root.</summary>
    Public UseOtherLdap As String = String.Empty
    Public UseOtherRootLdap As String = String.Empty

    ''' <summary>
    ''' Syncs the folder tree source into target: copyFiles copies files that are missing there,
    ''' overwrite also replaces those that differ, deleteOrphans removes target files the source lacks.
    ''' </summary>
    Public Sub CopyFolder_Sync(source As String, target As String, copyFiles As Boolean, overwrite As Boolean, deleteOrphans As Boolean)
        If Not Directory.Exists(source) Then Return
        Directory.CreateDirectory(target)
        For Each file In Directory.GetFiles(source)
            Dim dst = Path.Combine(target, Path.GetFileName(file))
            If copyFiles AndAlso (Not IO.File.Exists(dst) OrElse overwrite AndAlso Not IO.File.ReadAllBytes(dst).SequenceEqual(IO.File.ReadAllBytes(file))) Then IO.File.Copy(file, dst, True)
        Next
        If deleteOrphans Then
            For Each file In Directory.GetFiles(target)
                If Not IO.File.Exists(Path.Combine(source, Path.GetFileName(file))) Then IO.File.Delete(file)
            Next
        End If
        For Each folder In Directory.GetDirectories(source)
            CopyFolder_Sync(folder, Path.Combine(target, Path.GetFileName(folder)), copyFiles, overwrite, deleteOrphans)
        Next
    End Sub

    ''' <summary>The installed services; none where the platform cannot list them (Mono).</summary>
    Public Function GetInstalledServices() As ServiceController()
        Try
            Return ServiceController.GetServices()
        Catch ex As NotImplementedException
            Return {}
        End Try
    End Function
End Module
