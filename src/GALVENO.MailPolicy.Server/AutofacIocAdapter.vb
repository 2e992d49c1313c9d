Imports Autofac
Imports Autofac.Core
Imports ServiceStack.Configuration

''' <summary>
''' ServiceStack Funq IOC Adapter for Autofac. Register Types in the server Start function 
'''   and in the service's constructor (which comes second in the AppHost Start() function)
'''   For trouble shooting instructions, see https://github.com/ServiceStack/ServiceStack.AutofacIoc/blob/master/README.md
'''   or https://github.com/ServiceStack/ServiceStack.AutofacIoc/blob/master/src/ServiceStack.TrackingAutofacIocAdapter.cs
''' </summary>
Public Class AutofacIocAdapter
    Implements IContainerAdapter
    Private ReadOnly _container As ILifetimeScope

    Sub New(container As ILifetimeScope)
        _container = container
    End Sub

    'IContainerAdapter requirement  
    Public Function Resolve(Of T)() As T Implements IContainerAdapter.Resolve
        Return _container.Resolve(Of T)()
    End Function

    'IContainerAdapter requirement . Do not override. Returns the default value if it 
    'can't resolve the class
    Public Function TryResolve(Of T)() As T Implements IContainerAdapter.TryResolve
        Dim val As T
        Try
            If _container.TryResolve(val) Then Return val
        Catch ex As DependencyResolutionException
            'do nothing
        End Try
        Return val
    End Function
End Class
