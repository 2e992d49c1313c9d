Imports System.Runtime.InteropServices

<ComVisible(False)>
Public MustInherit Class RemoteServiceConnector(Of T)
    Implements IDisposable

    Protected _remoteObject As NamedPipeServiceClient(Of T)
    Protected _syncRoot As Object = New Object

    ''' <summary>
    ''' Returns (new if needed) instance of remote object, which communicate over named pipe.
    ''' Strategy of connection open/close is incapsulated in implementation class
    ''' </summary>
    Public MustOverride Function GetRemoteService() As T

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _remoteObject IsNot Nothing Then
                    _remoteObject.Dispose()
                    _remoteObject = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
