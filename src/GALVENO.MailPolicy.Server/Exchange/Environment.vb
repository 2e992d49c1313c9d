' Detects the locally installed Exchange version and the host's fully qualified name.
' ExchangeVersion prefers the version reported by Powershell.ExchangeVersionBySnapIn. Otherwise it
' turns the Version from GetExchangeVersion into a release year through GetExchangeVersionNumber
' and caches that year. GetExchangeVersion probes a chain of registry locations and finally the
' ese.dll file version, returning the first hit and caching it in a shared field. Both caches are
' shared per process and set without locking, so concurrent first calls may each run the probes.
Imports System.Net.NetworkInformation
Imports Microsoft.Win32
Imports System.Net


Namespace Exchange
Public Class Environment


    Private Shared Log As Core.Logging.ILogger = Core.Logging.LogManager.GetLogger("Exchange")
    ''' <summary>
    ''' -1 means not computed yet. GetExchangeVersionNumber also returns -1 for unknown versions, so
    ''' an unrecognised install is probed again on every access.
    ''' </summary>
    Private Shared _version As Integer = -1
    Private Shared _exchangeVersion As Version = Nothing

    Public Shared ReadOnly Property Is64 As Boolean
        Get
            ' An 8-byte pointer means the current process runs as 64-bit, whatever the operating
            ' system is.
            Return IntPtr.Size = 8
        End Get
    End Property
    Public Shared ReadOnly Property ExchangeVersion As Integer
        Get
            ' A positive snap-in version always wins and is read fresh each time rather than
            ' cached.
            If Powershell.ExchangeVersionBySnapIn > 0 Then
                Return Powershell.ExchangeVersionBySnapIn
            End If
            If _version < 0 Then
                _version = Exchange.Environment.GetExchangeVersionNumber
            End If
            Return _version
        End Get
    End Property

    Public Shared Function GetExchangeVersionNumber() As Integer
        Dim version = GetExchangeVersion()
        ' Example: 15.1 has Major 15 and Minor 1, giving 2016, while 15.0 gives 2013. Every 15.x
        ' with Minor above 0 is reported as 2016, and an unknown Major gives -1.
        Select Case version.Major
            Case 6 : Return 2003
            Case 8 : Return 2007
            Case 14 : Return 2010
            Case 15
                Select Case version.Minor
                    Case 0 : Return 2013
                    Case Else
                        Return 2016
                End Select
            Case Else : Return -1
        End Select
    End Function
    Public Shared Function GetExchangeVersion() As Version

        Dim version As New Version(0, 0)
        Dim subKey As RegistryKey = Nothing

        If _exchangeVersion IsNot Nothing Then Return _exchangeVersion

        Try
            Try
                ' The product's own key is tried first. A missing key or value throws and is
                ' swallowed, and a Major of 0 also falls through to the Exchange keys.
                Using productKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ci solution\MailPolicy")
                    version = New Version(productKey.GetValue("ExchangeVersion").ToString)
                End Using
                If version.Major > 0 Then Return version
            Catch ex As Exception

            End Try


            ' Under each root, the first version subkey whose HubTransportRole has a parsable
            ' ConfiguredVersion wins; subkeys lacking it throw and are skipped.
            For Each subKeyPath In {"SOFTWARE\Microsoft\ExchangeServer", "SOFTWARE\Microsoft\Exchange"}
                Try
                    subKey = Registry.LocalMachine.OpenSubKey(subKeyPath)
                    For Each key In subKey.GetSubKeyNames()
                        Try
                            Using keyNode = subKey.OpenSubKey(key), roleKey = keyNode.OpenSubKey("HubTransportRole")
                                version = New Version(CStr(roleKey.GetValue("ConfiguredVersion")))
                            End Using
                            Return version
                        Catch ex As Exception

                        End Try

                    Next

                Catch ex As Exception

                Finally
                    If subKey IsNot Nothing Then subKey.Close()
                End Try
            Next

            Try
                subKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\ExchangeServer")
                For Each key In subKey.GetSubKeyNames()
                    Try
                        Using keyNode = subKey.OpenSubKey(key), setupKey = keyNode.OpenSubKey("Setup")
                            version = New Version(CType(setupKey.GetValue("MsiProductMajor"), Integer), CType(setupKey.GetValue("MsiProductMinor"), Integer))
                        End Using
                        Return version
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception

            Finally
                If subKey IsNot Nothing Then subKey.Close()
            End Try
            Try
                subKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Exchange\Setup")
                version = New Version(CType(subKey.GetValue("MsiProductMajor"), Integer), CType(subKey.GetValue("MsiProductMinor"), Integer))
                Return version
            Catch ex As Exception

            Finally
                If subKey IsNot Nothing Then subKey.Close()
            End Try
            Try
                subKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Exchange\Setup")
                ' As a last resort, the code reads the file version of ese.dll in the bin folder
                ' below the Services path. For example, Services "D:\Exchange" yields
                ' "D:\Exchange\bin\ese.dll".
                version = New Version(FileVersionInfo.GetVersionInfo(String.Format("{0}\bin\ese.dll", subKey.GetValue("Services"))).FileVersion)
                Return version
            Catch ex As Exception

            Finally
                If subKey IsNot Nothing Then subKey.Close()
            End Try
        Finally
            ' This runs on every return path above, so a successful probe is cached, but only when
            ' Major is positive.
            If version IsNot Nothing AndAlso version.Major > 0 Then _exchangeVersion = version
        End Try


        Return version
    End Function
    Public Shared Function GetFQDN() As String
        Dim DomainName As String = IPGlobalProperties.GetIPGlobalProperties().DomainName
        ' Mono reports an unset Linux domain name as "(none)".
        If DomainName = "(none)" Then DomainName = ""
        Dim strHostName As String = Dns.GetHostName()
        Dim FQDN As String = ""
        ' Example: host "mail" and domain "corp.local" give "mail.corp.local", and a host name
        ' that already contains the domain is kept. An empty domain is contained in any string, so
        ' the bare host name is returned without a trailing dot.
        If Not strHostName.Contains(DomainName) Then
            FQDN = strHostName + "." + DomainName
        Else
            FQDN = strHostName
        End If
        Return FQDN
    End Function
End Class
End Namespace
