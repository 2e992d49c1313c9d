' Reads cluster resource configuration from the local machine registry. ClusterHelper checks for
' an HKLM\Cluster key, walks each subkey of Cluster\Resources, and turns each one into a
' ClusterResource with its Name, Type and the values under its Parameters subkey. All helper
' members are Shared, and each key the helpers open internally is closed by Using before they
' return.
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging
Imports Microsoft.Win32
Imports System.DirectoryServices
Imports System.Configuration.Install

Public Class ClusterResource
    ''' <summary>
    ''' FetchResource fills this with one entry per value name under the resource's Parameters key,
    ''' holding whatever object the registry returns for that value.
    ''' </summary>
    Private _parameters As New Dictionary(Of String, Object)
    Private _name As String = String.Empty
    Private _type As String = String.Empty

    Public Property Parameters() As Dictionary(Of String, Object)
        Get
            Return _parameters
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            _parameters = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property

    ''' <summary>
    ''' Example: Name "Disk Q" and Type "Physical Disk" give "Name: Disk Q, Type:Physical Disk.".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"Name: {Name}, Type:{Type}."
    End Function
End Class
Public Class ClusterHelper
    Public Shared ReadOnly Property IsClusterNode() As Boolean
        Get
            ' Only the direct subkeys of HKLM are checked, so a Cluster key anywhere deeper does
            ' not count.
            Return Array.Exists(Registry.LocalMachine.GetSubKeyNames, Function(key As String)
                                                                          Return key = "Cluster"
                                                                      End Function)
        End Get
    End Property
    Public Shared Function GetResources() As List(Of ClusterResource)
        Dim result As New List(Of ClusterResource)
        Using resourcesKey = Registry.LocalMachine.OpenSubKey("Cluster\Resources")
            ' Each subkey name is one resource; its key is opened, read by FetchResource and
            ' disposed before the next one.
            For Each resourceName As String In resourcesKey.GetSubKeyNames
                Using resourceKey = resourcesKey.OpenSubKey(resourceName)
                    result.Add(ClusterHelper.FetchResource(resourceKey))
                End Using
            Next
        End Using
        Return result
    End Function
    Public Shared Function FetchResource(key As RegistryKey) As ClusterResource
        Dim result As New ClusterResource
        ' A missing Name or Type value falls back to the empty string instead of Nothing.
        result.Name = key.GetValue("Name", "")
        result.Type = key.GetValue("Type", "")
        Using parametersKey = key.OpenSubKey("Parameters")
            For Each parameterName As String In parametersKey.GetValueNames
                result.Parameters.Add(parameterName, parametersKey.GetValue(parameterName))
            Next
        End Using
        Return result
    End Function
    ''' <summary>
    ''' The returned key is open and owned by the caller, who must dispose it; OpenSubKey returns
    ''' Nothing when the key does not exist.
    ''' </summary>
    Public Shared Function GetClusterRegistry() As RegistryKey
        Return Registry.LocalMachine.OpenSubKey("Cluster")
    End Function

    ''' <summary>
    ''' The private constructor keeps this Shared-only helper from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
