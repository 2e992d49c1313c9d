' Records, for each user email, the last time that user was seen, in one shared table that is
' created on first access and ignores the case of keys. UpdaterUser changes the table while
' holding a single shared lock. SaveLicenseCounter writes the whole table as XML, through the
' SerializableDictionary layout, to Settings.lic in the settings folder.
Imports System.IO
Imports System.ServiceModel.Channels
Imports System.Xml.Serialization

Public Class LicenseCounter
    Private Shared _syncLock As Object = New Object()
    Private Shared _serializer As XmlSerializer = New XmlSerializer(GetType(SerializableDictionary(Of String, DateTime)))

    Private Shared _userTable As SerializableDictionary(Of String, DateTime) = Nothing

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds the email with the current time, or overwrites the time if the email is already
    ''' present. Only one entry is kept per address.
    ''' </summary>
    Public Shared Sub UpdaterUser(userEmail As String)
        SyncLock _syncLock
            If UserTable.ContainsKey(userEmail) Then
                UserTable(userEmail) = DateTime.Now
            Else
                UserTable.Add(userEmail, DateTime.Now)
            End If
        End SyncLock
    End Sub

    Private Shared ReadOnly Property UserTable As Dictionary(Of String, DateTime)
        Get
            If _userTable Is Nothing Then
                _userTable = New SerializableDictionary(Of String, DateTime)(StringComparer.InvariantCultureIgnoreCase)

            End If

            Return _userTable
        End Get
    End Property

    Private Shared Sub SaveLicenseCounter()
        ' FileMode.Create replaces any existing file, so each save holds only the current table.
        Using file As FileStream = New FileStream(Location, FileMode.Create)
            _serializer.Serialize(file, UserTable)
        End Using
    End Sub

	Private Shared ReadOnly Property Location As String
		Get
			Return String.Format("{0}\Settings.lic", Settings.SettingsPath)
		End Get
	End Property
End Class
