Option Explicit On
Option Strict On

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports System.Xml.Serialization


Public Class Helper

    ''' <summary>
    ''' The private constructor prevents instances; every member of the class is shared.
    ''' </summary>
    Private Sub New()
        ' empty
    End Sub

    ''' <summary>
    ''' Collects exported concrete classes of this assembly that are marked serializable and have a
    ''' public parameterless constructor, keeping only those for which an XmlSerializer can actually
    ''' be built. Types whose serializer constructor throws are skipped, and the message goes to the
    ''' debug output.
    ''' </summary>
    Public Shared Function GetSerializedTypes() As Type()
        Dim res As New List(Of Type)
        For Each Typ As Type In GetType(Helper).Assembly.GetExportedTypes()
            If Typ.IsAbstract OrElse Not Typ.IsClass OrElse Not Typ.IsSerializable Then Continue For
            Dim consts() = Typ.GetConstructors()
            'search the default constructor exists!
            If consts.Any(Function(c) Not c.GetParameters.Any()) Then
                Try
                    ' Building the serializer is itself the test; the instance is discarded and
                    ' only the absence of an exception matters.
                    Dim xs = New XmlSerializer(Typ)
                    res.Add(Typ)
                Catch ex As Exception
                    Debug.WriteLine(ex.Message)
                End Try
            End If
        Next
        Return res.ToArray()
    End Function

    Private Shared ReadOnly _serializer As New BinaryFormatter
    ''' <summary>
    ''' Makes a deep copy by binary-serializing the whole object graph into memory and reading it
    ''' back, so every object reachable from obj must be serializable. The custom binder resolves
    ''' type names against the object's own assembly and its references.
    ''' </summary>
    Public Shared Function DeepClone(ByVal obj As Object) As Object
        Using s As New MemoryStream
            Dim binFormatter As New BinaryFormatter
            binFormatter.Binder = New SearchAssembliesBinder(obj.GetType.Assembly, True)
            binFormatter.Serialize(s, obj)
            ' Rewinds to the start so Deserialize reads the bytes just written rather than
            ' starting at the end of the stream.
            s.Position = 0
            Return binFormatter.Deserialize(s)
        End Using
    End Function

    ''' <summary>
    ''' Copies through an XML string round trip, so only members that XmlSerializer writes and reads
    ''' survive, and T needs a public parameterless constructor.
    ''' </summary>
    Public Shared Function XmlDeepClone(Of T)(value As T) As T
        Return XmlDeserialize(Of T)(XmlSerialize(Of T)(value))
    End Function

    Public Shared Function XmlSerialize(Of T)(value As T) As String
        Dim s As New XmlSerializer(GetType(T))
        Using w As New StringWriter
            s.Serialize(w, value)
            ' StringWriter reports UTF-16, so the XML declaration in the returned text names
            ' utf-16 whatever encoding is later used to store it.
            Return w.GetStringBuilder.ToString()
        End Using
    End Function

    Public Shared Function XmlDeserialize(Of T)(value As String) As T
        Dim s As New XmlSerializer(GetType(T))
        Using r As New StringReader(value)
            Return CType(s.Deserialize(r), T)
        End Using
    End Function

    ''' <summary>
    ''' Binary-serializes with the shared formatter and returns the bytes as Base64; Deserialize
    ''' reverses this.
    ''' </summary>
    Public Shared Function Serialize(Of T)(ByVal value As T) As String
        Using s As New MemoryStream
            _serializer.Serialize(s, value)
            s.Position = 0
            ' ToArray returns the whole buffer regardless of the stream position.
            Return Convert.ToBase64String(s.ToArray)
        End Using
    End Function

    Public Shared Function Deserialize(Of T)(ByVal value As String) As T
        ' Input that is not valid Base64 throws a FormatException here, before any
        ' deserialization.
        Dim bytes = Convert.FromBase64String(value)
        Using s As New MemoryStream(bytes.Length)
            s.Write(bytes, 0, bytes.Length)
            s.Position = 0
            Return CType(_serializer.Deserialize(s), T)
        End Using
    End Function

    ''' <summary>
    ''' Starts the executable without a window and with its working directory set to the
    ''' executable's own folder. It captures all standard output into the ByRef output argument and
    ''' returns the process exit code.
    ''' </summary>
    Public Shared Function RunConsoleApp(appPath As String, argumets As String, ByRef output As String) As Integer
        Dim psi As New ProcessStartInfo(appPath, argumets)
        psi.WorkingDirectory = System.IO.Path.GetDirectoryName(psi.FileName)
        psi.CreateNoWindow = True
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True

        Using exeProc = Process.Start(psi)

            ' Standard output is read to the end before waiting, so a child that fills the pipe
            ' buffer cannot block while this side waits for it to exit.
            output = exeProc.StandardOutput.ReadToEnd()
            exeProc.WaitForExit()
            Return exeProc.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' SerializationBinder which search types in this and referenced assemblies
    ''' </summary>
    Public NotInheritable Class SearchAssembliesBinder
        Inherits SerializationBinder

        Private ReadOnly _searchInDlls As Boolean
        Private ReadOnly _currentAssembly As Reflection.Assembly

        Public Sub New(ByVal currentAssembly As Reflection.Assembly, ByVal searchInDlls As Boolean)
            _currentAssembly = currentAssembly
            _searchInDlls = searchInDlls
        End Sub

        ''' <summary>
        ''' Ignores the assemblyName that was recorded in the stream and tries the type name against
        ''' the current assembly first, then against its referenced assemblies when searching is
        ''' enabled. The first type that resolves wins; if none resolves, the method returns
        ''' Nothing.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim names As New List(Of Reflection.AssemblyName)
            names.Add(_currentAssembly.GetName)
            If _searchInDlls Then
                names.AddRange(_currentAssembly.GetReferencedAssemblies())
            End If
            For Each name In names
                Dim t = GetTypeToDeserialize(typeName, name)
                If Not t Is Nothing Then
                    Return t
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function GetTypeToDeserialize(ByVal typeName As String, ByVal an As Reflection.AssemblyName) As Type
            ' Builds an assembly-qualified name such as "Ns.Type, AsmFullName"; Type.GetType
            ' returns Nothing rather than throwing when the type is not found.
            Return Type.GetType(String.Format("{0}, {1}", typeName, an.FullName))
        End Function
    End Class

End Class
