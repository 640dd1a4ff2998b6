Imports System.IO
Imports ComplianceCopies.ComplianceCopiesShared
Imports ElnetoInterfaceEngine
Imports EngineHost
Imports Microsoft.Office.Interop.Outlook
Imports Xunit

''' <summary>
''' Runs the module as the host example joins it: created by its ProgId, started with the host's
''' engine, messages sent through the engine's Send. Rules are read from a file that the
''' FileSettingsLocation setting names. Each test puts back the settings and files it changes.
''' </summary>
Public Class ModuleTests
    Implements IDisposable

    ''' <summary>
    ''' Registry section, under the host's title, that holds every setting these tests read, change
    ''' and put back.
    ''' </summary>
    Private Const Section As String = "ComplianceCopies"
    Private ReadOnly m_title As String = ElnetoShared.CYSUtil.YSUtil_GetAppTitle()
    ''' <summary>
    ''' Each changed setting's value before the test, or vbNullChar where it was absent. An empty
    ''' string can't mark absence, because "" is a real value here: the first test sets AddInId to
    ''' it.
    ''' </summary>
    Private ReadOnly m_saved As New Dictionary(Of String, String)
    ''' <summary>
    ''' Text of the default settings file and of the log before the test, or Nothing where the file
    ''' did not exist, so Dispose can rewrite or delete each one.
    ''' </summary>
    Private ReadOnly m_files As New Dictionary(Of String, String)
    ''' <summary>
    ''' GetTempFileName creates the file empty. The constructor makes FileSettingsLocation name it,
    ''' so every test reads its rules from here unless it points the setting elsewhere.
    ''' </summary>
    Private ReadOnly m_rulesFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' Captures standard error, where this host's message boxes go, so tests can see which errors
    ''' were reported.
    ''' </summary>
    Private ReadOnly m_errors As New StringWriter
    Private ReadOnly m_oldError As TextWriter = Console.Error

    ''' <summary>
    ''' The per-user app data file that the rules are loaded from when FileSettingsLocation is not
    ''' set.
    ''' </summary>
    Private ReadOnly Property DefaultSettingsFile As String = ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder(False) & "ComplianceCopiesSettings.xml"
    ''' <summary>
    ''' The file the module's log lines are appended to; the shutdown test reads it.
    ''' </summary>
    Private ReadOnly Property LogFile As String = ElnetoShared.CYSUtil.YSUtil_GetAppDataFolder(False) & "log.txt"

    Public Sub New()
        For Each key In {"AddInId", "BCCButtonCaption", "MeetingItemsStatus", "FileSettingsLocation"}
            ' vbNullChar as the default tells a missing key apart from one that holds "".
            m_saved(key) = GetSetting(m_title, Section, key, vbNullChar)
        Next
        For Each file In {DefaultSettingsFile, LogFile}
            m_files(file) = If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
        Next
        SaveSetting(m_title, Section, "FileSettingsLocation", m_rulesFile)
        Console.SetError(m_errors)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetError(m_oldError)
        For Each pair In m_saved
            ' A setting that was absent is deleted only if a test created it, since DeleteSetting
            ' raises an error for a key that isn't there.
            If pair.Value <> vbNullChar Then
                SaveSetting(m_title, Section, pair.Key, pair.Value)
            ElseIf GetSetting(m_title, Section, pair.Key, vbNullChar) <> vbNullChar Then
                DeleteSetting(m_title, Section, pair.Key)
            End If
        Next
        For Each pair In m_files
            ' Files that did not exist before are deleted, so the log and the default rules file
            ' don't carry over into the next test.
            If pair.Value Is Nothing Then File.Delete(pair.Key) Else File.WriteAllText(pair.Key, pair.Value)
        Next
        File.Delete(m_rulesFile)
    End Sub

    ''' <summary>
    ''' Each rule is "condition type|value|action type|value|exception type|value".
    ''' </summary>
    Private Shared Function RulesXml(ParamArray rules() As String) As String
        Return "<ComplianceCopiesRules>" & String.Concat(rules.Select(Function(rule) "<Rule><Id/>" & String.Concat(rule.Split("|"c).Select(Function(v) "<V>" & v & "</V>")) & "</Rule>")) & "</ComplianceCopiesRules>"
    End Function

    Private Sub WriteRules(ParamArray rules() As String)
        File.WriteAllText(m_rulesFile, RulesXml(rules))
    End Sub

    ''' <summary>
    ''' Starts the module without opening an explorer, so it has not yet subscribed to Send; a
    ''' caller that wants copies must call YSExplorerOpen first.
    ''' </summary>
    Private Shared Function StartModule(ByVal engine As Engine) As IModuleAPI
        Dim theModule As IModuleAPI = CreateObject("CComplianceCopies_NET.CComplianceCopies")
        theModule.YSStartup(engine)
        Return theModule
    End Function

    Private Shared Function CopiesOf(ByVal mail As OutlookItem) As String
        ' Type 1 (To) recipients are left out, type 3 shows as BCC and any other type as CC. They
        ' stay in recipient order, so the result keeps the order in which the module added the
        ' copies.
        Return String.Join(" ", From r In mail.Recipients Where r.Type <> 1 Select If(r.Type = 3, "BCC:", "CC:") & r.Name)
    End Function

    ''' <summary>
    ''' Sends one message through a new engine and module, and answers the copies it got.
    ''' </summary>
    Private Function Copies(Optional toLine As String = "ann@example.com", Optional subject As String = "Hello", Optional isPrivate As Boolean = False, Optional account As String = "", Optional sender As String = "", Optional onBehalfOf As String = "", Optional accounts As String = "Main;Work", Optional user As String = "Pat Lee;pat@example.com", Optional submitted As Boolean = False, Optional meeting As Boolean = False) As String
        ' A new engine and module for each call, so each send reads the rules file and the
        ' settings as they are at that moment.
        Dim engine As New Engine(user, accounts)
        StartModule(engine).YSExplorerOpen(Nothing)
        Dim mail = engine.CreateMessage(toLine, subject, isPrivate, account, sender, onBehalfOf, meeting)
        ' Set after creation because CreateMessage takes no argument for it.
        mail.Submitted = submitted
        ' Send answers False only when a module cancels; these rules never cancel, so every send
        ' must go.
        Assert.True(engine.Send(mail))
        Return CopiesOf(mail)
    End Function

    <Fact>
    Public Sub ModuleIsCreatedByProgIdIdentifiesItselfStartsAndShutsDown()
        ' Cleared, so the later check shows that startup writes the module's key into AddInId.
        SaveSetting(m_title, Section, "AddInId", "")
        WriteRules("0||1|c@x.com|0|")
        Dim engine As New Engine("Pat Lee;pat@example.com", "Main")
        Dim theModule = StartModule(engine)

        Assert.Equal("50", theModule.Key)
        Assert.Equal("ComplianceCopies", theModule.RegistryName)
        Assert.Equal("Compliance Copies", theModule.FriendlyName)
        Assert.Equal("", theModule.User)
        Assert.Equal(GetType(ComplianceCopies.CComplianceCopies).Assembly.GetName().Version.ToString(), theModule.Version)
        Assert.Equal("50", GetSetting(m_title, Section, "AddInId", ""))
        Assert.Equal("noerror", theModule.YSSendMessage("sort"))

        ' After shutdown, opening an explorer and sending adds no copies, and the log records the
        ' stop.
        theModule.YSShutdown()
        theModule.YSExplorerOpen(Nothing)
        Dim mail = engine.CreateMessage("ann@example.com", "Hello")
        engine.Send(mail)
        Assert.Equal("", CopiesOf(mail))
        Assert.Contains("ComplianceCopies is stopping", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub OpeningAnExplorerSubscribesToSend()
        WriteRules("0||1|c@x.com|0|")
        Dim engine As New Engine("Pat Lee;pat@example.com", "Main")
        Dim theModule = StartModule(engine)
        ' Sent before any explorer is open, so no module is subscribed and the rule adds no copy.
        Dim before = engine.CreateMessage("ann@example.com", "Hello")
        engine.Send(before)
        theModule.YSExplorerOpen(Nothing)
        Dim after = engine.CreateMessage("ann@example.com", "Hello")
        engine.Send(after)

        Assert.Equal("", CopiesOf(before))
        Assert.Equal("CC:c@x.com", CopiesOf(after))
    End Sub

    <Fact>
    Public Sub ButtonTurnsCopiesOffAndOnAgain()
        WriteRules("0||1|c@x.com|0|")
        Dim theModule = StartModule(New Engine("Pat Lee;pat@example.com", "Main"))
        ' With the caption at "BCC On", a press writes "BCC Off" and turns copies off, and a
        ' second press turns them back on. The off state outlasts this module instance: Copies
        ' starts a new one and still gets no copies.
        SaveSetting(m_title, Section, "BCCButtonCaption", "BCC On")

        theModule.YSButtonAction(0, False)
        Assert.Equal("BCC Off", GetSetting(m_title, Section, "BCCButtonCaption", ""))
        Assert.Equal("", Copies())
        theModule.YSButtonAction(0, False)
        Assert.Equal("CC:c@x.com", Copies())
    End Sub

    <Fact>
    Public Sub SampleSettingsAddCopiesOnSend()
        ' Overwrites the temp rules file with the sample settings file from the test output
        ' folder.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ComplianceCopiesSettings.xml"), m_rulesFile, True)

        Assert.Equal("CC:compliance@example.com BCC:legal@example.com BCC:archive@example.com", Copies(subject:="The Contract for May"))
        Assert.Equal("CC:compliance@example.com", Copies(subject:="Lunch"))
    End Sub

    <Fact>
    Public Sub RulesLoadFromTheDefaultFolderAndFromFileSettingsLocation()
        ' With FileSettingsLocation deleted, Load falls back to the default file in the app data
        ' folder. Item is 0-based, so Item(1) is the second rule.
        File.WriteAllText(DefaultSettingsFile, RulesXml("0||1|a@x.com|0|", "2|x|2|b@x.com|0|"))
        DeleteSetting(m_title, Section, "FileSettingsLocation")
        Dim rules As New CRules
        Assert.True(rules.Load())
        Assert.Equal(2, rules.Count)
        Assert.Equal("b@x.com", rules.Item(1).ActionValue)

        ' Pointing the setting back makes Load read only the temp file: one rule, with the codes
        ' 5, 1 and 6 as written.
        SaveSetting(m_title, Section, "FileSettingsLocation", m_rulesFile)
        WriteRules("5|sales|1|c@x.com|6|")
        rules = New CRules
        Assert.True(rules.Load())
        Assert.Equal(1, rules.Count)
        Assert.Equal({5, 1, 6}, {rules.Item(0).ConditionType, rules.Item(0).ActionType, rules.Item(0).ExceptionType})
        Assert.Equal("sales", rules.Item(0).ConditionValue)
    End Sub

    <Fact>
    Public Sub PublicHelpersMapCodesEncodeAndCompare()
        ' The text of each code maps back to the same code: conditions 0 to 5, actions 1 to 2 and
        ' exceptions 0 to 6.
        For code = 0 To 5
            Assert.Equal(code, CRules.FetchConditionTypeId(CRules.FetchConditionTypeText(code)))
        Next
        For code = 1 To 2
            Assert.Equal(code, CRules.FetchActionTypeId(CRules.FetchActionTypeText(code)))
        Next
        For code = 0 To 6
            Assert.Equal(code, CRules.FetchExceptionTypeId(CRules.FetchExceptionTypeText(code)))
        Next
        Assert.Equal("BCC", CRules.FetchActionTypeText(2))
        Assert.Equal("a&amp;b &lt;c&gt;", CRules.XMLEncode("a&b <c>"))
        Assert.Equal(1, ComplianceCopies.CComplianceCopies.MyCompare("bob@y.com", "ann; bob"))
        Assert.Equal(0, ComplianceCopies.CComplianceCopies.MyCompare("carl@y.com", "ann; bob"))
    End Sub

    <Fact>
    Public Sub Conditions_EachTypeMatchesItsOwnField()
        WriteRules("1|bob|1|c@x.com|0|")
        Assert.Equal("CC:c@x.com", Copies(toLine:="ann@x.com; Bob@y.com"))
        Assert.Equal("", Copies(toLine:="ann@x.com"))

        ' Type 2 tests the subject. The value is split on spaces, so either "budget" or "urgent"
        ' matches, whatever the case.
        WriteRules("2|budget urgent|1|c@x.com|0|")
        Assert.Equal("CC:c@x.com", Copies(subject:="URGENT: lunch"))
        Assert.Equal("", Copies(subject:="Lunch"))

        ' Type 3 tests the sending account. A message with no account set is judged by the first
        ' mail account in profile order: no match with "Main;Work", a match with "Work;Main".
        WriteRules("3|work|1|c@x.com|0|")
        Assert.Equal("CC:c@x.com", Copies(account:="Work"))
        Assert.Equal("", Copies(account:="Main"))
        Assert.Equal("", Copies())
        Assert.Equal("CC:c@x.com", Copies(accounts:="Work;Main"))

        WriteRules("4|boss|1|c@x.com|0|")
        Assert.Equal("", Copies())
        Assert.Equal("CC:c@x.com", Copies(user:="The Boss;tb@x.com"))
        Assert.Equal("CC:c@x.com", Copies(onBehalfOf:="Desk;boss@x.com"))
        Assert.Equal("CC:c@x.com", Copies(user:="Pat Lee;boss@x.com;/o=x/cn=pat", sender:="P;/o=x/cn=pat"))

        ' Type 5 looks only at whom the message is sent on behalf of, so a user named "Sales Rep"
        ' sending for itself does not match.
        WriteRules("5|sales|1|c@x.com|0|")
        Assert.Equal("CC:c@x.com", Copies(onBehalfOf:="Sales Desk;desk@x.com"))
        Assert.Equal("", Copies(user:="Sales Rep;rep@x.com"))

        ' An unknown condition type matches nothing.
        WriteRules("9|hello|1|c@x.com|0|")
        Assert.Equal("", Copies())
    End Sub

    <Fact>
    Public Sub Exceptions_EachTypeCancelsAMatchOnItsOwnField()
        ' Each exception type reads the same field as the condition of that number. A match
        ' cancels the rule's copy even though condition 0 matches every message.
        WriteRules("0||1|c@x.com|1|legal")
        Assert.Equal("", Copies(toLine:="ann@x.com; Legal@x.com"))

        WriteRules("0||1|c@x.com|2|draft")
        Assert.Equal("", Copies(subject:="Draft plan"))

        WriteRules("0||1|c@x.com|3|work")
        Assert.Equal("", Copies(account:="Work"))
        Assert.Equal("CC:c@x.com", Copies(account:="Main"))

        WriteRules("0||1|c@x.com|4|boss")
        Assert.Equal("", Copies(onBehalfOf:="Boss;boss@x.com"))
        Assert.Equal("", Copies(user:="The Boss;tb@x.com"))
        Assert.Equal("CC:c@x.com", Copies())

        ' Unlike exception 4, exception 5 ignores the sender itself, so "The Boss" as the user
        ' still gets the copy.
        WriteRules("0||1|c@x.com|5|boss")
        Assert.Equal("", Copies(onBehalfOf:="Boss;boss@x.com"))
        Assert.Equal("CC:c@x.com", Copies(user:="The Boss;tb@x.com"))

        ' Exception 6 takes no value and cancels on a private message.
        WriteRules("0||1|c@x.com|6|")
        Assert.Equal("", Copies(isPrivate:=True))
    End Sub

    <Fact>
    Public Sub Actions_EachMatchingRuleAddsItsOwnCopies()
        ' Rules apply in order, each adding its own copies. The first rule's list gives two BCCs
        ' and drops the trailing empty entry, "hello" matches the subject "Hello", the empty CC
        ' value adds nothing, and "urgent;" does not match.
        WriteRules("0||2|a@x.com; b@x.com;|0|", "2|hello|1|c@x.com|0|", "0||1||0|", "2|urgent;|1|d@x.com|0|")

        Assert.Equal("BCC:a@x.com BCC:b@x.com CC:c@x.com", Copies())
    End Sub

    <Fact>
    Public Sub Filters_LeaveSubmittedMessagesAndUnwantedItemTypesAlone()
        WriteRules("0||1|c@x.com|0|")
        ' A message that is already submitted gets no copies.
        Assert.Equal("", Copies(submitted:=True))

        ' With MeetingItemsStatus set to "Only", a plain mail gets no copies while a meeting
        ' request does, and the recipient condition and exception still apply to it.
        SaveSetting(m_title, Section, "MeetingItemsStatus", "Only")
        Assert.Equal("", Copies())
        WriteRules("1|ann|1|c@x.com|1|legal")
        Assert.Equal("CC:c@x.com", Copies(meeting:=True))
    End Sub

    <Fact>
    Public Sub SettingsFile_UnreadableFilesAreReportedAndValuesDecoded()
        ' A truncated document and one with the wrong root both fail to load; between them they
        ' report ReadSettingsFromXML four times on standard error.
        File.WriteAllText(m_rulesFile, "<ComplianceCopiesRules><Rule>")
        Assert.False(New CRules().Load())
        File.WriteAllText(m_rulesFile, "<Rules/>")
        Assert.False(New CRules().Load())
        Assert.Equal(4, Split(m_errors.ToString(), "ReadSettingsFromXML").Length - 1)

        ' A missing rules file is reported under LoadXMLFile, and sending then goes through with
        ' no copies.
        SaveSetting(m_title, Section, "FileSettingsLocation", m_rulesFile & ".missing")
        Assert.False(New CRules().Load())
        Assert.Contains("LoadXMLFile", m_errors.ToString())
        Assert.Equal("", Copies())

        SaveSetting(m_title, Section, "FileSettingsLocation", m_rulesFile)
        ' Values are decoded twice: the XML reader turns "&amp;lt;" into "&lt;", and Load turns
        ' that into "<", so the file text gives "<urgent> R&D".
        WriteRules("2|&amp;lt;urgent&amp;gt; R&amp;amp;D|1|c@x.com|0|")
        Dim rules As New CRules
        rules.Load()
        Assert.Equal("<urgent> R&D", rules.Item(0).ConditionValue)
    End Sub

End Class
