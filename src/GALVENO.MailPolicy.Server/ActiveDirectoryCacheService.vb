Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' Looks up directory objects by e-mail ahead of time: addresses queued when a message starts are
''' read in the background, and the processing later waits for the result. A result is kept for
''' ten minutes.
''' </summary>
Public Class ActiveDirectoryCacheService
    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("ActiveDirectoryCacheService")
    Private ReadOnly _adControllerFactory As IADControllerFactory
    Private ReadOnly _lookups As New ConcurrentDictionary(Of String, Tuple(Of Date, Task(Of ADObject)))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(adControllerFactory As IADControllerFactory)
        _adControllerFactory = adControllerFactory
    End Sub

    ''' <summary>
    ''' Connects to the directory once, so that the first message does not pay for it.
    ''' </summary>
    Public Sub Start()
        Task.Run(Sub()
                     Try
                         _adControllerFactory.GetADController()
                     Catch ex As Exception
                         Log.Warn(ex, "The directory is not reachable yet")
                     End Try
                 End Sub)
    End Sub

    Public Sub QueueEmailsToRead(emails As String())
        For Each email In emails.Where(Function(e) Not String.IsNullOrEmpty(e))
            GetLookup(email)
        Next
    End Sub

    ''' <summary>
    ''' The directory object for the address, or Nothing when there is none, the lookup failed or
    ''' the token was cancelled first.
    ''' </summary>
    Public Function WaitResult(email As String, cancellationToken As CancellationToken) As ADObject
        Try
            Dim lookup = GetLookup(email)
            lookup.Wait(cancellationToken)
            Return lookup.Result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetLookup(email As String) As Task(Of ADObject)
        Dim entry = _lookups.AddOrUpdate(email,
            Function(key) Tuple.Create(Date.Now, Task.Run(Function() Lookup(key))),
            Function(key, old) If(Date.Now.Subtract(old.Item1).TotalMinutes > 10, Tuple.Create(Date.Now, Task.Run(Function() Lookup(key))), old))
        Return entry.Item2
    End Function

    Private Function Lookup(email As String) As ADObject
        Try
            Return _adControllerFactory.GetADController().GetObjectByEmail(email)
        Catch ex As Exception
            Log.Warn(ex, "Lookup of {0} failed", email)
            Return Nothing
        End Try
    End Function
End Class
