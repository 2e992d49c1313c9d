' Round trips of the stored-credential encryption: modForEWS and clsServiceMailbox.
Imports GALVENO.MailPolicy.AdministrationConsole
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CryptTests

    ''' <summary>
    ''' Calls a public shared method of a console module by reflection: the module type is found by
    ''' its full name in the assembly holding clsServiceMailbox and the method is invoked with no
    ''' target.
    ''' </summary>
    Friend Shared Function CallModule(moduleName As String, method As String, ParamArray args As Object()) As Object
        Return GetType(clsServiceMailbox).Assembly.GetType("GALVENO.MailPolicy.AdministrationConsole." & moduleName).GetMethod(method).Invoke(Nothing, args)
    End Function

    <Theory>
    <InlineData("Secret#1")>
    <InlineData("päßwörd with spaces")>
    Public Sub PassWordCryptRoundTrips(clear As String)
        Dim crypted = CStr(CallModule("modForEWS", "PassWordCrypt", clear))
        ' Encryption must change the text and PassWordEnCrypt must restore it, non-ASCII letters
        ' and spaces included; empty input decrypts to empty.
        Assert.NotEqual(clear, crypted)
        Assert.Equal(clear, CStr(CallModule("modForEWS", "PassWordEnCrypt", crypted)))
        Assert.Equal("", CStr(CallModule("modForEWS", "PassWordEnCrypt", "")))
    End Sub

    <Fact>
    Public Sub CryptStringRoundTripsAndWrapsForTheMailbox()
        Dim box As New clsServiceMailbox(False, "localhost", False, "svc@example.test", "svc", "pw", "EXAMPLE", -1)
        Dim xml = "<user><mail>a@example.test</mail></user>"
        Dim crypted = box.CryptString(xml)
        Assert.NotEqual(xml, crypted)
        ' Encrypting the same text twice gives different results, so crypted strings cannot be
        ' compared to test whether their clear texts are equal.
        Assert.NotEqual(crypted, box.CryptString(xml))
        Assert.Equal(xml, box.EnCryptString(crypted))
        ' The non-public wrapper puts an {oofItemStart: marker into its output, and
        ' xmlService_GetXmlFromCryptedString reads that form back to the original XML.
        Dim wrapped = CStr(GetType(clsServiceMailbox).GetMethod("xmlService_CreateCryptedString", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(box, {xml}))
        Assert.Contains("{oofItemStart:", wrapped)
        Assert.Equal(xml, box.xmlService_GetXmlFromCryptedString(wrapped))
    End Sub
End Class
