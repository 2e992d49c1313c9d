' Macros, special variables, the settings file, the rule data contract and the helpers the rule jobs rest on.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Threading
Imports GALVENO.MailPolicy.Core.ActiveDirectory
Imports GALVENO.MailPolicy.Core.Conditions
Imports GALVENO.MailPolicy.Core.Logging
Imports GALVENO.MailPolicy.Core.Reccurrence
Imports Xunit

' Mono's WinForms, behind every RTF path, is not safe to use from parallel test classes.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SupportTests

    <Fact>
    Public Sub SenderMacrosExpandInTextHtmlAndRtf()
        Dim user As New CIUser("alee") With {.givenName = "Ann", .sn = "Lee", .title = "CFO", .Mail = "ann.lee@example.com"}
        ' The value set at index 1 must come out under @@xData1.
        user(1) = "Board"
        Dim builder As New MacroStringBuilder()
        MacroHelper.AppendSenderMacros(builder, user)
        Dim nl = Environment.NewLine

        Assert.Equal("Ann Lee (alee)" & nl & "CFO, Board" & nl & "ann",
                     builder.BuildTextString("@@givenName @@sn (@@sAMAccountName)" & nl & "##title, @@xData1" & nl & "Fax ##facsimileTelephoneNumber" & nl & "@@mail==substring(0;3)"))
        Assert.Equal("<html><body>Ann<br>ann.lee@example.com</body></html>",
                     builder.BuildHtmlString("<html><body>##givenName<br>Fax ##facsimileTelephoneNumber<br>@@mail</body></html>"))
        Assert.Contains("Dear Ann Lee", MessageHelper.GetRtfBodyText(builder.BuildRtfString("{\rtf1\ansi Dear @@givenName @@sn\par}")))
    End Sub

    <Fact>
    Public Sub PrefixedMacrosFallBackToThePlainOnes()
        Dim builder As New MacroStringBuilder() With {.MacroPrefix = "Delegate_"}
        builder.SetMacro("mail", "boss@example.com")
        builder.SetMacro("Delegate_mail", "pa@example.com")
        builder.SetMacro("subject", "Hello")
        Assert.Equal("pa@example.com: Hello", builder.BuildTextString("@@mail: @@subject"))
    End Sub

    ''' <summary>
    ''' The promo block is kept, and the gone block, whose marker carries a past date, is dropped
    ''' together with its placeholder line in text and its &lt;br&gt; in HTML. In text, the break
    ''' after the kept value comes out as Environment.NewLine while the first vbLf stays. In RTF the
    ''' braces are escaped as \{ and \}.
    ''' </summary>
    <Fact>
    Public Sub SpecialVariablesKeepOnlyBlocksValidToday()
        Dim vars = "{##promo}{dats 01.01.2000}Summer sale{end ##promo}{##gone}{date 01.01.2000}Old{end ##gone}"
        Dim svb As New SpecialVariablesBuilder(New MessageReport())
        Assert.Equal("Hello" & vbLf & "Summer sale" & Environment.NewLine & "Bye", svb.ProcessTxt("Hello" & vbLf & "{##promo}" & vbLf & "{##gone}" & vbLf & "Bye", vars))
        Assert.Equal("<body>Hi<br>Summer sale<br>Bye</body>", svb.ProcessHtml("<body>Hi<br>{##promo}<br>{##gone}<br>Bye</body>", vars))
        Dim rtf = svb.ProcessRtf("{\rtf1\ansi Hi\par \{##promo\}\par}", "{\rtf1\ansi \{##promo\}\{dats 01.01.2000\}Sale\{end ##promo\}}")
        Assert.Contains("Sale", MessageHelper.GetRtfBodyText(rtf))
    End Sub

    ''' <summary>
    ''' ModXML keeps settings in shared module fields, so the test writes them, sets each to another
    ''' value, and reads back. INI_3_DefExceptions still holds both entries when reading starts, yet
    ''' ends with exactly two, so reading replaces the list rather than appending to it.
    ''' </summary>
    <Fact>
    Public Sub SettingsFileWritesAndReadsBack()
        Dim file = Path.GetTempFileName()
        ModXML.INI_ModeAuto = True
        ModXML.INI_LdapPass = "s3cret"
        ModXML.INI_SepStart = "_"
        ModXML.INI_DefmyOwnValues(2) = "own"
        ModXML.INI_3_DefExceptions.AddRange({"a@x", "b@x"})
        ModXML.cisXML_Writer(file)

        ModXML.INI_ModeAuto = False
        ModXML.INI_LdapPass = ""
        ModXML.INI_SepStart = "-"
        ModXML.INI_DefmyOwnValues(2) = ""
        ModXML.cisXML_Reader(file)
        Assert.True(ModXML.INI_ModeAuto)
        Assert.Equal("s3cret", ModXML.INI_LdapPass)
        Assert.Equal("_", ModXML.INI_SepStart)
        Assert.Equal("own", ModXML.INI_DefmyOwnValues(2))
        Assert.Equal({"a@x", "b@x"}, ModXML.INI_3_DefExceptions)
    End Sub

    ''' <summary>
    ''' Both a DataContract round trip and Clone must keep the name, the derived condition and
    ''' action types, the condition Id and nested settings. The serializer is given no known types,
    ''' so the derived types must resolve through the Rule contract itself.
    ''' </summary>
    <Fact>
    Public Sub RuleListRoundTripsThroughDataContractAndClone()
        Dim rule As New Rule With {.Name = "Tag external"}
        rule.Conditions.Add(New SubjectTextCondition With {.SearchList = {"offer"}.ToList(), .IsInverse = True})
        rule.Conditions.Add(New MessageProcessTimeCondition With {.Recurrence = New Recurrence With {.RecurrenceType = RecurrenceType.Weekly}})
        rule.Exceptions.Add(New HeaderTextCondition With {.IsException = True})
        rule.Actions.Add(New AddXHeaderAction With {.HeaderName = "X-Tag", .HeaderValue = "ext"})
        rule.ElseActions.Add(New AddDisclaimerAction With {.Disclaimer = New Disclaimer With {.TextDisclaimer = "d.txt"}})
        Dim serializer As New DataContractSerializer(GetType(List(Of Rule)))
        Dim copies As New List(Of Rule)
        Using ms As New MemoryStream()
            serializer.WriteObject(ms, New List(Of Rule) From {rule})
            ms.Position = 0
            copies.Add(DirectCast(serializer.ReadObject(ms), List(Of Rule)).Single())
        End Using
        copies.Add(DirectCast(rule.Clone(), Rule))

        For Each copy In copies
            Assert.Equal("Tag external", copy.Name)
            Dim subject = Assert.IsType(Of SubjectTextCondition)(copy.Conditions(0))
            Assert.Equal(rule.Conditions(0).Id, subject.Id)
            Assert.True(subject.IsInverse)
            Assert.Equal("offer", subject.SearchList.Single())
            Assert.Equal(RecurrenceType.Weekly, DirectCast(copy.Conditions(1), MessageProcessTimeCondition).Recurrence.RecurrenceType)
            Assert.True(Assert.IsType(Of HeaderTextCondition)(copy.Exceptions.Single()).IsException)
            Assert.Equal("ext", Assert.IsType(Of AddXHeaderAction)(copy.Actions.Single()).HeaderValue)
            Assert.Equal("d.txt", Assert.IsType(Of AddDisclaimerAction)(copy.ElseActions.Single()).Disclaimer.TextDisclaimer)
        Next
    End Sub

    ''' <summary>
    ''' A call that never returns must end in OperationCanceledException after the 300 ms span, and
    ''' its worker must really stop, shown by InProcess falling back to zero within five seconds. An
    ''' exception thrown by the call itself passes through with its own type and message.
    ''' </summary>
    <Fact>
    Public Sub HungDirectoryCallIsAbortedAfterItsTimeout()
        Dim pool As New AbortableThreadPool()
        Dim ex = Assert.Throws(Of OperationCanceledException)(
            Sub() ADController.DoWithAttempts(Sub() Thread.Sleep(Timeout.Infinite), pool, 1, TimeSpan.FromMilliseconds(300), TimeSpan.Zero, True))
        Assert.Contains("aborted", ex.Message)
        Assert.True(SpinWait.SpinUntil(Function() pool.InProcess = 0, 5000))
        Dim failing = Assert.Throws(Of InvalidOperationException)(
            Sub() ADController.DoWithAttempts(Sub() Throw New InvalidOperationException("no DC"), pool, 1, TimeSpan.FromSeconds(5), TimeSpan.Zero, True))
        Assert.Equal("no DC", failing.Message)
    End Sub

    ''' <summary>
    ''' Each output line holds the level name, two spaces and the formatted message; an error line
    ''' also carries the exception's message.
    ''' </summary>
    <Fact>
    Public Sub LevelCallsHandTheirFormatArgumentsToLogMessage()
        Dim log As ILogger = New StringBuilderLog()
        log.Info("rule {0} took {1} ms", "Tag", 5)
        log.Error(New InvalidOperationException("boom"), "rule {0} failed", "Tag")
        Dim text = log.ToString()
        Assert.Contains("Information  rule Tag took 5 ms", text)
        Assert.Contains("Error  rule Tag failed", text)
        Assert.Contains("boom", text)
    End Sub

    ''' <summary>
    ''' Both output files start as 4096 zero bytes. Unless encrypt and decrypt truncate their
    ''' output, leftover bytes would trail the decrypted "short text".
    ''' </summary>
    <Fact>
    Public Sub FileCryptOverwritesALongerOutputFile()
        Dim clear = Path.GetTempFileName(), crypted = Path.GetTempFileName(), back = Path.GetTempFileName()
        File.WriteAllText(clear, "short text")
        For Each f In {crypted, back} : File.WriteAllBytes(f, New Byte(4095) {}) : Next
        Functions.EncDec.Encrypt(clear, crypted, "pw")
        Functions.EncDec.Decrypt(crypted, back, "pw")
        Assert.Equal("short text", File.ReadAllText(back))
    End Sub
End Class
