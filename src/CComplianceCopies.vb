' Adds CC or BCC recipients to outgoing Outlook items according to a stored list of compliance
' rules. The host engine supplies itself at startup, and each explorer opening subscribes this
' module to send events. Each send reaches YSItemEvent, which filters the item by its submitted
' state, the toolbar toggle and the meeting-item setting. It then evaluates every rule: CheckCC
' tests the rule's condition, CheckForExceptions can veto it, and CCIt adds the rule's recipients.
' Sender, account and on-behalf-of data come through a Redemption session cached in m_rdoSession,
' and the identity exceptions read fields that FetchExceptionParameters must fill first. Both
' sides of each comparison are lowercased, split into phrases by CKeywords, and split into ';'
' alternatives by MyCompare before YSUtil_Compare runs.
Imports ElnetoShared
Imports ElnetoInterfaceEngine
Imports Outlook = Microsoft.Office.Interop.Outlook

''' <summary>
''' COM ProgID under which this class is registered, so COM clients can create it by this name.
''' </summary>
<System.Runtime.InteropServices.ProgId("CComplianceCopies_NET.CComplianceCopies")>
Public Class CComplianceCopies
    Implements IModuleAPI
    '//------------------------------------------------------------make changes only in this region-----------------------------------------
    Private Const m_addInId As Integer = 50 'ComplianceCopies                  '<-- Unique number here
    ''' <summary>
    ''' Section name for every GetSetting and SaveSetting call and the category passed to the log,
    ''' so changing it orphans settings already saved, such as the button toggle and the
    ''' meeting-item choice.
    ''' </summary>
    Private Const m_section As String = "ComplianceCopies"                '<-- Unique friendly name here
    Private Const m_friendlyName As String = "Compliance Copies"                '<-- Unique friendly name here
    Private Const m_toolbarName As String = "Elneto Software"
    '//-----------------------------------------------------------------------------------------------------------------------------------------
    Private m_engine As IEngineAPI
    ''' <summary>
    ''' Rule list that is loaded on the first send event and reused for every later one; it is
    ''' reloaded only after this field is set back to Nothing.
    ''' </summary>
    Private m_rules As ComplianceCopiesShared.CRules
    ''' <summary>
    ''' Redemption session bound to Outlook's MAPI session. Whichever of CheckCC or
    ''' FetchExceptionParameters runs first creates it, and later calls share it.
    ''' FetchDefaultAccountName, GetSMTPAddressViaAccount and FetchAddressEntry read it without
    ''' checking for Nothing, so they must run after it is set.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession
    ''' <summary>
    ''' These five sender-identity fields are written only by FetchExceptionParameters, which blanks
    ''' all of them first. They are read only by the AccountName, From and SentOnBehalfOf branches
    ''' of CheckForExceptions.
    ''' </summary>
    Private m_emailAccountName As String
    Private m_emailSentOnBehalfOfAddress As String
    Private m_emailSentOnBehalfOfName As String
    Private m_emailFromAddress As String
    Private m_emailFromName As String
    '/////////////////////////////////'<--initialization and deflation related module functions
    Private Sub Class_Terminate_Renamed()
        '//**optional module API function  //add ITERM cleanup/deflation stuff here
        '//*****************************************************************
        'perform unnitialisation code here
        '//*****************************************************************
        m_rules = Nothing
        ' After these references are dropped, the next identity lookup creates a fresh Redemption
        ' session and the next send event reloads the rules.
        m_rdoSession = Nothing
        m_engine = Nothing
    End Sub

    ''' <summary>
    ''' Returns the numeric m_addInId in string form, so 50 is reported as "50".
    ''' </summary>
    Private ReadOnly Property IModuleAPI_Key() As String Implements IModuleAPI.Key
        Get
            '//**mandatory module API function
            IModuleAPI_Key = m_addInId 'Key must be a unique numeric value to identify the DLL to the engine.
        End Get
    End Property

    ''' <summary>
    ''' Reports the same value that serves as this module's settings section.
    ''' </summary>
    Private ReadOnly Property IModuleAPI_RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            '//**mandatory module API function
            IModuleAPI_RegistryName = m_section
        End Get
    End Property

    Private ReadOnly Property IModuleAPI_FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            '//**mandatory module API function
            IModuleAPI_FriendlyName = m_friendlyName 'FriendlyName is used for descriptions in help documents
        End Get
    End Property

    ''' <summary>
    ''' Recomputed from the volume licenses on every read; nothing is cached.
    ''' </summary>
    Private ReadOnly Property IModuleAPI_User() As String Implements IModuleAPI.User
        Get
            '//**mandatory module API function
            IModuleAPI_User = CYSUtil.YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    ''' <summary>
    ''' Reports the add-in assembly's version, formatted by Version.ToString.
    ''' </summary>
    Private ReadOnly Property IModuleAPI_Version() As String Implements IModuleAPI.Version
        Get
            '//**mandatory module API function
            IModuleAPI_Version = My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>
    ''' Keeps only the first engine reference it receives, so a repeated startup does not replace
    ''' it. It also records the add-in id under this module's settings section. Any failure is shown
    ''' in a message box and cleared, and the function returns its default 0.
    ''' </summary>
    Private Function IModuleAPI_YSStartup(ByRef Engine As Object) As Integer Implements IModuleAPI.YSStartup
        '//*****************************************************************
        'perform unnitialisation code here
        '//*****************************************************************
        On Error GoTo errHandler
        '//**mandatory module API function
        If (m_engine Is Nothing) Then
            m_engine = CType(Engine, ElnetoInterfaceEngine.IEngineAPI)
        End If

        SaveSetting(YSUtil_GetAppTitle(), m_section, "AddInId", CStr(m_addInId))

        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ComplianceCopies.Startup")
        Call Err.Clear()
    End Function

    ''' <summary>
    ''' Logs before releasing the engine; the cached rules and the Redemption session are kept until
    ''' the class is torn down.
    ''' </summary>
    Private Function IModuleAPI_YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        WriteToLog("Shutdown", "ComplianceCopies is stopping")
        '//*****************************************************************
        'perform de-nnitialisation code here
        '//*****************************************************************
        '//**mandatory module API function
        m_engine = Nothing

    End Function

    ''' <summary>
    ''' Performs no action for any message, so every input gets "noerror".
    ''' </summary>
    Private Function IModuleAPI_YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        On Error GoTo errHandler

        '//**mandatory module API function
        '
        'perform specific action here
        'theMessage--action to be performed, e.g."sort" or for extra data "sort|special"

        '//**mandatory return value, noerror if ok, error if not
        IModuleAPI_YSSendMessage = "noerror"

        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "ComplianceCopies.SendMessage")
    End Function


    ''' <summary>
    ''' Optional extensions use the explorer mimics (open, close activate and deactivate) allows you to programmatically explore 
    ''' or use stuff from the desired namespace.
    ''' </summary>
    Private Function IModuleAPI_YSExplorerOpen(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        '//**optional module API function
        'Maybe used for an events requiring an explorer

        If Not (m_engine Is Nothing) Then
            ' Requests send events for YSItemEvent. This runs on every explorer opening, and
            ' nothing is requested if startup has not yet supplied the engine.
            m_engine.YSSubscribeToItemEvent(Me, ElnetoInterfaceEngine.EventSelectors.EventSelectorType.EventSelectorType_service_Send, "", "")
        End If
    End Function
    Private Function IModuleAPI_YSExplorerClose(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerClose
        '//**optional module API function

    End Function
    Private Function IModuleAPI_YSExplorerActivate(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerActivate
        '//**optional module API function

    End Function

    Private Function IModuleAPI_YSExplorerDeactivate(ByVal explorer As Outlook.Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate
        '//**optional module API function

    End Function

    Private Function YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer

    End Function

    Private Function IModuleAPI_YSInspectorOpen(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        '//**optional module API function
        On Error GoTo errHandler

        'Maybe used for an events requiring an inspector
        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ComplianceCopies.YSInspectorOpen")
    End Function
    Private Function IModuleAPI_YSInspectorClose(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorClose
        '//**optional module API function

    End Function
    Private Function IModuleAPI_YSInspectorActivate(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorActivate
        '//**optional module API function

    End Function

    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Outlook.Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate
        '//**optional module API function

    End Function

    ''' <summary>
    ''' Flips the stored caption between "BCC On" and "BCC Off" whichever buttonId arrives.
    ''' ButtonEnabled reads the same setting at send time, so this acts as the on/off switch for the
    ''' whole module. CancelDefault is left unchanged.
    ''' </summary>
    Private Function IModuleAPI_YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        '//**optional module API function

        'Toggle the BCC button
        Dim buttonCaption As String

        buttonCaption = GetSetting(YSUtil_GetAppTitle(), m_section, "BCCButtonCaption", "BCC On")

        ' Any stored value other than exactly "BCC On" counts as off and flips back to "BCC On",
        ' so an unexpected value recovers after one click.
        If buttonCaption = "BCC On" Then
            SaveSetting(YSUtil_GetAppTitle(), m_section, "BCCButtonCaption", "BCC Off")
        Else
            SaveSetting(YSUtil_GetAppTitle(), m_section, "BCCButtonCaption", "BCC On")
        End If
    End Function

    Private Function IModuleAPI_YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
        '//**optional module API function

    End Function

    Private Function IModuleAPI_YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction
        '//**optional module API function

    End Function

    ''' <summary>
    ''' Acts only on service_Send events. Every loaded rule is evaluated in order, and each rule
    ''' whose condition passes and whose exception does not apply adds its own recipients, so one
    ''' message can gain copies from several rules. Cancel is set False and never set True, so the
    ''' send always proceeds, including after an error. iStart records how far the method got and is
    ''' reported by the error handler.
    ''' </summary>
    Private Function IModuleAPI_YSItemEvent(ByRef eventSelector As ElnetoInterfaceEngine.EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
        '//**optional module API function
        On Error GoTo errHandler

        ' Holds the item as Object; it stays Nothing when the event is not a send.
        Dim olMailItem As Object = Nothing

        Dim iCheckBySubjectEnabled As Integer
        Dim sCheckBySubjectEnabled As String

        Dim iCheckAllEmailsEnabled As Integer

        Dim iCheckByToEnabled As Integer
        Dim sCheckByToEnabled As String

        Dim iCheckByFromEnabled As Integer
        Dim sCheckByFromEnabled As String

        Dim iCheckBySentOnBehalfOfEnabled As Integer
        Dim sCheckBySentOnBehalfOfEnabled As String

        Dim iCheckByAccountNameEnabled As Integer
        Dim sCheckByAccountNameEnabled As String
        ' Set per rule by CheckForExceptions; True means that rule's copy is skipped.
        Dim cancelThis As Boolean = False
        Dim bPassCheck As Boolean

        Dim iCount2 As Integer
        Dim iStart As Integer

        Dim myRule As ComplianceCopiesShared.CRule

        If eventSelector = ElnetoInterfaceEngine.EventSelectors.EventSelectorType.EventSelectorType_service_Send Then
            iStart = 2

            ' Task request items skip the Submitted test and continue. Any other item that is
            ' already submitted leaves the method with no changes.
            If OutlookTypeName(item) = "TaskRequestAcceptItem" Or OutlookTypeName(item) = "TaskRequestDeclineItem" Or OutlookTypeName(item) = "TaskRequestItem" Or OutlookTypeName(item) = "TaskRequestUpdateItem" Then
                'leave it alone
            Else
                If item.Submitted = True Then
                    Exit Function
                End If
            End If

            ' With the toggle off, no rule is evaluated and the item is untouched.
            If ButtonEnabled() = False Then
                WriteToLog("YSItemEvent", "Compliance Copies Button : OFF : Exiting Sub")
                Exit Function
            End If

            WriteToLog("YSItemEvent", "Compliance Copies called: " & eventSelector)

            iStart = 3
            ' Clears any cancel request that arrived with the event before the rules run.
            Cancel = False

            Dim strType As String
            Dim strItemValues As String
            strType = OutlookTypeName(item)
            ' MeetingItemsStatus controls which item types are processed, defaulting to "Both".
            ' "Only" keeps just MeetingItem, "Never" drops MeetingItem and "Both" keeps every
            ' type. Any other stored value falls through with no filtering and no log line.
            strItemValues = GetSetting(YSUtil_GetAppTitle(), m_section, "MeetingItemsStatus", "Both")

            If strItemValues = "Only" Then
                If strType <> "MeetingItem" Then
                    WriteToLog("YSItemEvent", "MeetingItem only wanted: " & strType)
                    Exit Function
                End If
            ElseIf strItemValues = "Never" Then
                If strType = "MeetingItem" Then
                    WriteToLog("YSItemEvent", "MeetingItem never wanted: " & strType)
                    Exit Function
                End If
            ElseIf strItemValues = "Both" Then
                WriteToLog("YSItemEvent", "MeetingItem also wanted: " & strType)
            End If

            ' The item is kept late-bound, as meeting and task request items are not MailItems.
            olMailItem = item
            iStart = 4

            WriteToLog("YSItemEvent", "Retrieving options")
            ' Rules are cached after the first load, so later edits to the stored rules are not
            ' seen while m_rules is set.
            If m_rules Is Nothing Then
                m_rules = New ComplianceCopiesShared.CRules
                m_rules.Load()
            End If

            ' With zero rules the loop body never runs and no recipient is added.
            For iCount2 = 0 To (m_rules.Count - 1)

                ' Every flag and text is reset per rule. CheckCC takes them ByRef and its phrase
                ' loops overwrite the text arguments, so values would otherwise leak from one rule
                ' into the next.
                iCheckAllEmailsEnabled = 0
                iCheckByToEnabled = 0
                sCheckByToEnabled = ""
                iCheckBySubjectEnabled = 0
                sCheckBySubjectEnabled = ""
                iCheckByAccountNameEnabled = 0
                sCheckByAccountNameEnabled = ""
                iCheckByFromEnabled = 0
                sCheckByFromEnabled = ""
                iCheckBySentOnBehalfOfEnabled = 0
                sCheckBySentOnBehalfOfEnabled = ""

                myRule = m_rules.Item(iCount2)

                ' Each rule selects exactly one condition, and its value is lowercased to match
                ' the lowercased item fields in CheckCC. A condition type not listed here leaves
                ' every flag at 0, so CheckCC returns False and the rule adds nothing.
                If myRule.ConditionType = ComplianceCopiesShared.CRules.ConditionType.AllEmails Then
                    iCheckAllEmailsEnabled = 1
                ElseIf myRule.ConditionType = ComplianceCopiesShared.CRules.ConditionType.IfToContains Then
                    iCheckByToEnabled = 1
                    sCheckByToEnabled = myRule.ConditionValue.ToLower
                ElseIf myRule.ConditionType = ComplianceCopiesShared.CRules.ConditionType.IfSubjectContains Then
                    iCheckBySubjectEnabled = 1
                    sCheckBySubjectEnabled = myRule.ConditionValue.ToLower
                ElseIf myRule.ConditionType = ComplianceCopiesShared.CRules.ConditionType.IfAccountNameContains Then
                    iCheckByAccountNameEnabled = 1
                    sCheckByAccountNameEnabled = myRule.ConditionValue.ToLower
                ElseIf myRule.ConditionType = ComplianceCopiesShared.CRules.ConditionType.IfFromContains Then
                    iCheckByFromEnabled = 1
                    sCheckByFromEnabled = myRule.ConditionValue.ToLower
                ElseIf myRule.ConditionType = ComplianceCopiesShared.CRules.ConditionType.IfSentOnBehalfOfContains Then
                    iCheckBySentOnBehalfOfEnabled = 1
                    sCheckBySentOnBehalfOfEnabled = myRule.ConditionValue.ToLower
                End If

                iStart = 32

                bPassCheck = False
                ' AllEmails bypasses CheckCC, so no item save or Redemption lookup happens for the
                ' condition. The exception check below still runs.
                If iCheckAllEmailsEnabled Then
                    bPassCheck = True
                Else
                    bPassCheck = CheckCC(olMailItem, iCheckBySubjectEnabled, sCheckBySubjectEnabled, iCheckByToEnabled, sCheckByToEnabled, iCheckByAccountNameEnabled, sCheckByAccountNameEnabled, iCheckByFromEnabled, sCheckByFromEnabled, iCheckBySentOnBehalfOfEnabled, sCheckBySentOnBehalfOfEnabled)
                End If

                WriteToLog("YSItemEvent", "Checking conditions: " & bPassCheck.ToString)

                iStart = 34

                'Check exceptions.  If any pass, we do not save to CS
                cancelThis = CheckForExceptions(olMailItem, myRule)
                ' An applying exception overrides a passing condition. Exceptions are checked even
                ' when the condition failed, so their lookups run for every rule.
                If cancelThis = True Then
                    bPassCheck = False
                End If

                WriteToLog("YSItemEvent", "Checking exceptions: " & cancelThis.ToString)

                'if ok, send the item based on the action rule
                If bPassCheck = True Then
                    ' CCIt returns True only when the last address in ActionValue produced a
                    ' recipient. An empty ActionValue returns False and is logged as a failure
                    ' here.
                    If CCIt(olMailItem, myRule.ActionType, myRule.ActionValue) Then
                        WriteToLog("YSItemEvent", "Sending message of type " & OutlookTypeName(item))

                        If BypassSecurity() = False Then
                            olMailItem.Save()
                        End If
                    Else
                        WriteToLog("YSItemEvent", "Failed to add recipient")
                    End If
                Else
                    WriteToLog("YSItemEvent", "Checked filter...no matches found")
                End If

            Next
        End If

        iStart = 36

        If BypassSecurity() = False Then
            m_engine.YSDeleteFromOutlookFolder(Outlook.OlDefaultFolders.olFolderOutbox, olMailItem.Subject)
        End If
        olMailItem = Nothing
        Exit Function
errHandler:
        ' Reports the last iStart checkpoint passed. CheckCC, CheckForExceptions and CCIt each
        ' have their own handler, so errors inside them do not reach this one.
        YSUtil_MsgBox("Error occurred at line " & iStart & ".  Reason: " & Err.Description, , "ComplianceCopies.ItemSend")
        Call Err.Clear()
        ' Lets the send go ahead after any failure.
        Cancel = False
    End Function

    ''' <summary>
    ''' Adds every address in the ';'-separated actionValue to the item's Recipients as CC or BCC,
    ''' using Outlook's OlMailRecipientType values 2 and 3. Each address is resolved but kept even
    ''' when resolution fails. The result is True only when the final address was added, and an
    ''' empty actionValue returns False without touching the item. iLastLineNumber is a progress
    ''' checkpoint for the error message.
    ''' </summary>
    Private Function CCIt(ByRef olMailItem As Object, ByVal actionTypeId As ComplianceCopiesShared.CRules.ActionType, ByVal actionValue As String) As Boolean
        On Error GoTo errHandler

        CCIt = False
        Dim iLastLineNumber As Integer = 2
        Dim myCurrentRecipients As Object
        Dim myNewRecipient As Object
        Dim ccValue As String = actionValue
        Dim recipientType As Integer
        Dim bResolveSuccess As Boolean
        Dim ccRecipient As String
        Dim iLoopStart As Integer
        Dim iLoopStop As Integer
        Dim sSSMAPIUtils As Object

        WriteToLog("CCIt", "Getting ready to also send to " & ccValue)

        iLastLineNumber = 4

        If ccValue <> "" Then

            iLastLineNumber = 6

            If actionTypeId = ComplianceCopiesShared.CRules.ActionType.BCC Then
                recipientType = 3 'BCC
                WriteToLog("CCIt", "Preparing BCC to " & ccValue)
            Else
                recipientType = 2 'CC
                WriteToLog("CCIt", "Preparing to CC to " & ccValue)
            End If

            iLastLineNumber = 8
            myCurrentRecipients = olMailItem.Recipients
            If Right(ccValue, 1) = ";" Then
                ccValue = Left(ccValue, Len(ccValue) - 1)
            End If

            'Now check to see if we have more than one entry to prepare
            iLoopStart = 1
            iLoopStop = InStr(iLoopStart, ccValue, ";")
            While iLoopStop
                ccRecipient = Trim(Mid(ccValue, iLoopStart, iLoopStop - iLoopStart))
                iLoopStart = iLoopStop + 1

                myNewRecipient = myCurrentRecipients.Add(ccRecipient)

                iLastLineNumber = 10
                myNewRecipient.Type = recipientType

                iLastLineNumber = 12
                bResolveSuccess = myNewRecipient.Resolve()
                If bResolveSuccess = True Then
                    WriteToLog("CCIt", "Successfully added " & ccRecipient & " as a recipient")
                Else
                    WriteToLog("CCIt", "Failed to resolve address '" & ccRecipient & "'...sending message anyway")
                End If

                iLastLineNumber = 14
                iLoopStop = InStr(iLoopStart, ccValue, ";")
            End While

            'Also handle last item
            If iLoopStart = 1 Then
                ccRecipient = Trim(ccValue)
            Else
                ccRecipient = Trim(Mid(ccValue, iLoopStart, Len(ccValue) - iLoopStart + 1))
            End If

            myNewRecipient = myCurrentRecipients.Add(ccRecipient)
            ' Only the last recipient's creation decides the return value; the recipients added in
            ' the loop do not affect it.
            If myNewRecipient Is Nothing Then
                WriteToLog("CCIt", "Error occurred.  Failed to create recipient with address '" & ccRecipient & "'")
            Else
                iLastLineNumber = 16
                myNewRecipient.Type = recipientType

                iLastLineNumber = 18
                bResolveSuccess = myNewRecipient.Resolve()
                If bResolveSuccess = True Then
                    WriteToLog("CCIt", "Successfully added " & ccRecipient & " as a recipient")
                Else
                    WriteToLog("CCIt", "Failed to resolve address '" & ccRecipient & "'...sending message anyway")
                End If

                CCIt = True
            End If

            iLastLineNumber = 24
            myNewRecipient = Nothing
            myCurrentRecipients = Nothing

            If BypassSecurity() = False Then
                sSSMAPIUtils = CreateObject("SSOutlook.SSMAPIUtils")
                sSSMAPIUtils.Cleanup()
                sSSMAPIUtils = Nothing
            End If
        End If

        Exit Function
errHandler:
        ' iLastLineNumber names the last checkpoint reached. The function returns False unless the
        ' last recipient had already been added.
        YSUtil_MsgBox("Error CC'ing email of type " & TypeName(olMailItem) & ": " & Err.Description & "; LastLineNumber: " & iLastLineNumber, , "ComplianceCopies.CCIt")
        Call Err.Clear()
    End Function

    ''' <summary>
    ''' Reads the setting that YSButtonAction toggles. A missing setting defaults to "BCC On", so
    ''' the module is active until the button is first pressed.
    ''' </summary>
    Private Function ButtonEnabled() As Boolean
        Dim bEnabled As Boolean = False
        Dim buttonCaption As String

        buttonCaption = GetSetting(YSUtil_GetAppTitle(), m_section, "BCCButtonCaption", "BCC On")

        If buttonCaption = "BCC On" Then
            bEnabled = True
        End If

        Return bEnabled
    End Function

    ''' <summary>
    ''' Returns 1 when the trimmed find matches any of the ';'-separated, trimmed alternatives in
    ''' pattern under YSUtil_Compare, and 0 otherwise. For example, pattern "alpha; beta" is tested
    ''' as "alpha" and then "beta", stopping at the first nonzero result. It is Shared, so it needs
    ''' no instance. An error shows a message box and returns 0.
    ''' </summary>
    Public Shared Function MyCompare(ByRef find As String, ByRef pattern As String) As Integer
        On Error GoTo errHandler

        Dim myString As String
        Dim myPattern As String
        Dim iCount As Integer
        Dim sFindPatterns() As String
        Dim bFound As Boolean = False
        Dim compareResult As Integer

        MyCompare = 0

        sFindPatterns = Split(pattern, ";", , CompareMethod.Text)

        myString = Trim(find)
        For iCount = 0 To UBound(sFindPatterns)
            myPattern = Trim(sFindPatterns(iCount))
            compareResult = YSUtil_Compare(myString, myPattern)
            If compareResult Then
                bFound = True
                Exit For
            End If
        Next

        If bFound = True Then
            MyCompare = 1
        End If

        Exit Function
errHandler:
        MyCompare = 0
        YSUtil_MsgBox("Error occurred comparing '" & find & "' and '" & pattern & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "MyCompare")
    End Function

    ''' <summary>
    ''' Splits textTo into phrases using CKeywords' default delimiter and returns True on the first
    ''' phrase that MyCompare matches against emailTo; with no phrases it returns False. textTo is
    ''' ByVal, so reusing it for the current phrase leaves the caller's value intact.
    ''' </summary>
    Private Function IsAMatch(ByVal emailTo As String, ByVal textTo As String) As Boolean
        Dim myKeywords As CKeywords
        Dim iLoopCounter As Integer
        Dim iFound As Integer
        Dim bResult As Boolean = False

        myKeywords = New CKeywords
        myKeywords.KeywordList = textTo

        WriteToLog("IsAMatch", "Looking for To '" & emailTo & "'")

        For iLoopCounter = 0 To myKeywords.PhraseCount() - 1
            textTo = myKeywords.PhraseItem(iLoopCounter)

            WriteToLog("IsAMatch", "Comparing with '" & textTo & "'")

            iFound = MyCompare(emailTo, textTo)
            If iFound Then
                bResult = True
                Exit For
            Else
                bResult = False
            End If
        Next

        myKeywords = Nothing

        WriteToLog("IsAMatch", "Found: " & bResult)

        Return bResult
    End Function

    ''' <summary>
    ''' Evaluates one rule condition in group order Subject, To, AccountName, From, SentOnBehalfOf.
    ''' Each group runs only while nothing has matched, so the first match decides. The item is
    ''' saved and opened through Redemption only when an AccountName, From or SentOnBehalfOf check
    ''' is enabled. The text arguments are ByRef and get overwritten by the phrase loops. An error
    ''' shows a message box and returns False.
    ''' </summary>
    Private Function CheckCC(ByRef olMailItem As Object,
                             ByRef saveBySubjectEnabled As Integer,
                             ByRef textSubject As String,
                             ByRef saveByToEnabled As Integer,
                             ByRef textTo As String,
                             ByRef saveByAccountNameEnabled As Integer,
                             ByRef textAccountName As String,
                             ByRef saveByFromEnabled As Integer,
                             ByRef textFrom As String,
                             ByRef saveBySentOnBehalfOfEnabled As Integer,
                             ByRef textSentOnBehalfOf As String) As Boolean
        On Error GoTo errHandler

        CheckCC = False
        Dim pattern As String
        Dim sentOnBehalfOfPattern As String
        Dim emailAccountName As String = ""
        Dim emailSentOnBehalfOfName As String = ""
        Dim emailSentOnBehalfOfAddress As String = ""
        Dim emailFromName As String = ""
        Dim emailFromAddress As String = ""
        Dim bMatched As Boolean = False
        Dim bFound As Boolean
        Dim myKeywords As CKeywords
        Dim iCounter As Integer
        Dim iFound As Integer
        Dim myRdoMail As Redemption.RDOMail
        Dim strEntryId As String
        Dim olApp As Outlook.Application
        Dim olNameSpace As Object
        Dim myFromAddress As String
        Dim myFromName As String
        Dim foundDefaultEmailFrom As Boolean
        Dim bSentOnBehalfOfChecked As Boolean
        Dim sentByEntry As Redemption.RDOAddressEntry

        ' The lowercased subject is the find side. Each CKeywords phrase of the rule text is
        ' passed to MyCompare as the pattern.
        If saveBySubjectEnabled Then
            pattern = CStr(olMailItem.Subject)
            pattern = LCase(pattern)

            WriteToLog("CheckCC", "Looking for subject '" & pattern & "'")

            myKeywords = New CKeywords
            myKeywords.KeywordList = textSubject

            For iCounter = 0 To myKeywords.PhraseCount() - 1
                textSubject = myKeywords.PhraseItem(iCounter)

                WriteToLog("CheckCC", "Checking subject '" & textSubject & "'")

                iFound = MyCompare(pattern, textSubject)
                If iFound Then
                    bMatched = True
                    Exit For
                Else
                    bMatched = False
                End If
            Next

            WriteToLog("CheckCC", "Found: " & bMatched)

            myKeywords = Nothing
        End If

        ' The lowercased To line is split on ';' into recipients. Each recipient, with any
        ' surrounding single quotes removed, is tested by IsAMatch against the whole rule text;
        ' for example "'ann'; bob" is checked as "ann" and then "bob", after MyCompare's trim.
        If saveByToEnabled Then
            If Not bMatched Then
                pattern = LCase(CStr(olMailItem.To))

                WriteToLog("CheckCC", "Looking for To '" & pattern & "'")

                bFound = False

                'Handle multiple email recipients
                myKeywords = New CKeywords
                myKeywords.KeywordListDelimiter = ";"
                myKeywords.KeywordList = pattern

                For iCounter = 0 To myKeywords.PhraseCount() - 1
                    pattern = StripQuotes(myKeywords.PhraseItem(iCounter))

                    WriteToLog("CheckCC", "Checking To '" & pattern & "'")

                    'Look for one match within the value
                    bFound = IsAMatch(pattern, textTo)
                    If bFound Then
                        bMatched = True
                        Exit For
                    Else
                        bMatched = False
                    End If
                Next

                WriteToLog("CheckCC", "Found: " & bMatched)
            End If
        End If

        ' Identity data is read from the saved item through Redemption. The save and the EntryID
        ' read run under Resume Next, so failures there are ignored and the lookup uses whatever
        ' EntryID was read.
        If saveByAccountNameEnabled <> 0 Or saveByFromEnabled <> 0 Or saveBySentOnBehalfOfEnabled <> 0 Then
            On Error Resume Next

            WriteToLog("CheckCC", "Fetching EntryId")

            ' An unsent item has no EntryID until it is saved, and GetMessageFromID below needs
            ' one.
            olMailItem.Save()

            WriteToLog("CheckCC", "Saved Item")

            strEntryId = olMailItem.EntryID

            WriteToLog("CheckCC", "EntryId: " & strEntryId)

            Err.Clear()
            On Error GoTo errHandler

            ' The session is built once from Outlook's own MAPI session object and cached, because
            ' the helper methods read m_rdoSession directly.
            If m_rdoSession Is Nothing Then
                olApp = m_engine.olApp
                olNameSpace = olApp.Session
                m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
                m_rdoSession.MAPIOBJECT = olNameSpace.MAPIOBJECT
            End If

            myRdoMail = m_rdoSession.GetMessageFromID(strEntryId)

            myFromName = ""
            myFromAddress = ""
            ' With an account object, the account's current user name and SMTP address are also
            ' kept. The sender fallback below uses them when the item has no sender.
            If myRdoMail.Account Is Nothing Then
                'For POP, Activsync, and Imap accounts (or an X400 account) we will not be able to GetAccount.
                emailAccountName = FetchDefaultAccountName()

                WriteToLog("CheckCC", "Default AccountName: " & emailAccountName)
            Else
                emailAccountName = myRdoMail.Account.Name

                myFromName = myRdoMail.Account.CurrentUser.Name
                myFromAddress = myRdoMail.Account.CurrentUser.SMTPAddress

                WriteToLog("CheckCC", "(non default) AccountName: " & myFromName)
                WriteToLog("CheckCC", "(non default) AccountSMTP: " & myFromAddress)
            End If


            If myRdoMail.SentOnBehalfOf Is Nothing Then
                sentOnBehalfOfPattern = ""

                WriteToLog("CheckCC", "SentOnBehalfOf is nothing")
            Else
                emailSentOnBehalfOfName = myRdoMail.SentOnBehalfOf.Name
                emailSentOnBehalfOfAddress = myRdoMail.SentOnBehalfOf.SMTPAddress

                WriteToLog("CheckCC", "SentOnBehalfOfName: " & emailSentOnBehalfOfName)
                WriteToLog("CheckCC", "SentOnBehalfOfAddress: " & emailSentOnBehalfOfAddress)
            End If

            ' Sender resolution falls back in stages. A resolved Sender wins. Otherwise a raw
            ' sender address is used, resolved to SMTP where possible. With no sender address at
            ' all, the account's user and then the session's current user are taken, and
            ' foundDefaultEmailFrom is set.
            If myRdoMail.Sender Is Nothing Then

                'CDO objects exit early because we cannot get to getAddressEntryfromID
                If myRdoMail.SenderEmailAddress <> "" Then

                    'If not SMTP then try to resolve
                    If myRdoMail.SenderEmailType <> "SMTP" Then
                        sentByEntry = Nothing
                        'However, if we have a senderEntryID... then we can get a senderEntry
                        'otherwise an AddressEntryfromID will error out of course with an empty string
                        If myRdoMail.SenderEntryID <> "" Then
                            sentByEntry = Me.FetchAddressEntry(myRdoMail)
                        End If

                        If Not sentByEntry Is Nothing Then
                            emailFromName = sentByEntry.Name
                            emailFromAddress = sentByEntry.SMTPAddress
                        Else
                            emailFromName = myRdoMail.SenderName
                            emailFromAddress = myRdoMail.SenderEmailAddress

                            WriteToLog("CheckCC", "SenderName (Raw): " & emailFromName)
                            WriteToLog("CheckCC", "SenderAddress (Raw): " & emailFromAddress)

                            'if SMTP not resolved it starts with a '/' (although the accountfromfrom might also begin with a '/'.)
                            If emailFromAddress.StartsWith("/") Then
                                ' On a match this replaces both values with that account user's
                                ' name and SMTP address; otherwise they stay as the raw values.
                                GetSMTPAddressViaAccount(emailFromName, emailFromAddress)

                                WriteToLog("CheckCC", "SenderName (via Account): " & emailFromName)
                                WriteToLog("CheckCC", "SenderAddress (via Account): " & emailFromAddress)
                            End If
                        End If


                    Else
                        emailFromName = myRdoMail.SenderName
                        emailFromAddress = myRdoMail.SenderEmailAddress
                    End If

                    WriteToLog("CheckCC", "SenderName: " & emailFromName)
                    WriteToLog("CheckCC", "SenderAddress: " & emailFromAddress)

                Else
                    'SShell.pdf (pg 74) - The Sender is nothing if the sender belongs to another Exchange forest and the user is 
                    '        not logged on to the other Exchange forest.

                    If myFromAddress <> "" Then
                        emailFromName = myFromName
                        emailFromAddress = myFromAddress

                        WriteToLog("CheckCC", "(non default account) FromName: " & emailFromName)
                        WriteToLog("CheckCC", "(non default account) FromAddress: " & emailFromAddress)
                    Else
                        emailFromName = m_rdoSession.CurrentUser.Name
                        emailFromAddress = m_rdoSession.CurrentUser.SMTPAddress

                        ' A current user without an SMTP address falls back to the account name
                        ' found above as the address to compare.
                        If emailFromAddress = "" Then
                            emailFromAddress = emailAccountName
                        End If

                        ' Marks the From identity as the session user rather than the message's
                        ' own sender. The From checks below use this flag to decide whether to
                        ' skip the direct sender comparison.
                        foundDefaultEmailFrom = True

                        WriteToLog("CheckCC", "Default FromName: " & emailFromName)
                        WriteToLog("CheckCC", "Default FromAddress: " & emailFromAddress)
                    End If
                End If
            Else
                emailFromName = myRdoMail.Sender.Name
                emailFromAddress = myRdoMail.Sender.SMTPAddress

                WriteToLog("CheckCC", "(non default) FromName: " & emailFromName)
                WriteToLog("CheckCC", "(non default) FromAddress: " & emailFromAddress)
            End If
        End If


        ' The account check is skipped silently when no account name was found.
        If saveByAccountNameEnabled Then
            If Not bMatched Then
                If emailAccountName <> "" Then
                    emailAccountName = LCase(emailAccountName)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = textAccountName

                    WriteToLog("CheckCC", "Looking for Account '" & emailAccountName & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        textAccountName = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & textAccountName & "'")

                        iFound = MyCompare(emailAccountName, textAccountName)
                        If iFound Then
                            bMatched = True
                            Exit For
                        Else
                            bMatched = False
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & bMatched)
                End If
            End If
        End If

        ' From rules compare up to four values in order: the on-behalf-of address, the
        ' on-behalf-of name, the sender address and the sender name. Each value has surrounding
        ' single quotes stripped and is lowercased, and empty values are skipped.
        If saveByFromEnabled Then

            If Not bMatched Then
                ' bSentOnBehalfOfChecked records that a sent-on-behalf-of value existed and was
                ' compared against textFrom.
                If emailSentOnBehalfOfAddress <> "" Then
                    bSentOnBehalfOfChecked = True

                    pattern = StripQuotes(emailSentOnBehalfOfAddress)
                    pattern = LCase(pattern)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = textFrom

                    WriteToLog("CheckCC", "Looking for other From Address '" & pattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        textFrom = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & textFrom & "'")

                        iFound = MyCompare(pattern, textFrom)
                        If iFound Then
                            bMatched = True
                            Exit For
                        Else
                            bMatched = False
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & bMatched)
                End If
            End If

            If Not bMatched Then
                If emailSentOnBehalfOfName <> "" Then
                    bSentOnBehalfOfChecked = True

                    pattern = StripQuotes(emailSentOnBehalfOfName)
                    pattern = LCase(pattern)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = textFrom

                    WriteToLog("CheckCC", "Looking for other From Name '" & pattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        textFrom = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & textFrom & "'")

                        iFound = MyCompare(pattern, textFrom)
                        If iFound Then
                            bMatched = True
                            Exit For
                        Else
                            bMatched = False
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & bMatched)
                End If
            End If

            'Now check on the FromAddress when it is different than validated through the sentOnBehalfOf
            If Not bMatched Then
                If emailFromAddress <> "" Then
                    ' When the sender is only the default session user and an on-behalf-of value
                    ' was already compared, the direct sender is not compared, so such a message
                    ' is matched only on its on-behalf-of identity.
                    If foundDefaultEmailFrom And bSentOnBehalfOfChecked Then
                        'We already checked the SMTPAddress.  Now we only re-check the direct FromAddress's
                        WriteToLog("CheckCC", "Skipping direct From Name comparison")
                    Else
                        pattern = StripQuotes(emailFromAddress)
                        pattern = LCase(pattern)

                        myKeywords = New CKeywords
                        myKeywords.KeywordList = textFrom

                        WriteToLog("CheckCC", "Looking for From Address '" & pattern & "'")

                        For iCounter = 0 To myKeywords.PhraseCount() - 1
                            textFrom = myKeywords.PhraseItem(iCounter)

                            WriteToLog("CheckCC", "Comparing with '" & textFrom & "'")

                            iFound = MyCompare(pattern, textFrom)
                            If iFound Then
                                bMatched = True
                                Exit For
                            Else
                                bMatched = False
                            End If
                        Next

                        myKeywords = Nothing

                        WriteToLog("CheckCC", "Found: " & bMatched)
                    End If
                End If
            End If

            If Not bMatched Then
                If emailFromName <> "" Then
                    If foundDefaultEmailFrom And bSentOnBehalfOfChecked Then
                        'We already checked the SMTPAddress.  Now we only re-check the direct FromAddress's
                        WriteToLog("CheckCC", "Skipping direct From Address comparison")
                    Else
                        pattern = StripQuotes(emailFromName)
                        pattern = LCase(pattern)

                        myKeywords = New CKeywords
                        myKeywords.KeywordList = textFrom

                        WriteToLog("CheckCC", "Looking for From Name '" & pattern & "'")

                        For iCounter = 0 To myKeywords.PhraseCount() - 1
                            textFrom = myKeywords.PhraseItem(iCounter)

                            WriteToLog("CheckCC", "Comparing with '" & textFrom & "'")

                            iFound = MyCompare(pattern, textFrom)
                            If iFound Then
                                bMatched = True
                                Exit For
                            Else
                                bMatched = False
                            End If
                        Next

                        myKeywords = Nothing

                        WriteToLog("CheckCC", "Found: " & bMatched)
                    End If
                End If
            End If
        End If

        ' SentOnBehalfOf rules test the on-behalf-of name first and then its address, the reverse
        ' of the From order.
        If saveBySentOnBehalfOfEnabled Then
            If Not bMatched Then
                If emailSentOnBehalfOfName <> "" Then
                    sentOnBehalfOfPattern = StripQuotes(emailSentOnBehalfOfName)
                    sentOnBehalfOfPattern = LCase(sentOnBehalfOfPattern)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = textSentOnBehalfOf

                    WriteToLog("CheckCC", "Looking for Sent On Behalf Of name: '" & sentOnBehalfOfPattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        textSentOnBehalfOf = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & textSentOnBehalfOf & "'")

                        iFound = MyCompare(sentOnBehalfOfPattern, textSentOnBehalfOf)
                        If iFound Then
                            bMatched = True
                            Exit For
                        Else
                            bMatched = False
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & bMatched)
                End If
            End If

            If Not bMatched Then
                If emailSentOnBehalfOfAddress <> "" Then
                    sentOnBehalfOfPattern = StripQuotes(emailSentOnBehalfOfAddress)
                    sentOnBehalfOfPattern = LCase(sentOnBehalfOfPattern)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = textSentOnBehalfOf

                    WriteToLog("CheckCC", "Looking for Sent On Behalf Of address: '" & sentOnBehalfOfPattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        textSentOnBehalfOf = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & textSentOnBehalfOf & "'")

                        iFound = MyCompare(sentOnBehalfOfPattern, textSentOnBehalfOf)
                        If iFound Then
                            bMatched = True
                            Exit For
                        Else
                            bMatched = False
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & bMatched)
                End If
            End If
        End If

        ' Only this normal path copies bMatched into the result; the error handler leaves the
        ' initial False.
        CheckCC = bMatched

        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred - could not check CC.  Reason: " & Err.Description, , "ComplianceCopies.CheckCC")
    End Function

    ''' <summary>
    ''' Returns True when the rule's exception applies, which makes YSItemEvent skip that rule's
    ''' copy. The item's value is the find side and the exception text is the pattern, so
    ''' MyCompare's ';' alternatives come from the exception text. The identity-based exceptions
    ''' first call FetchExceptionParameters to refill the m_email fields for this item. NoExceptions
    ''' and any unlisted type return False.
    ''' </summary>
    Private Function CheckForExceptions(ByRef olMailItem As Object, ByRef theRule As ComplianceCopiesShared.CRule) As Boolean
        On Error GoTo errHandler

        CheckForExceptions = False
        Dim found As Boolean = False
        Dim bPassCheck As Boolean
        Dim pattern As String
        Dim sSubject As String
        Dim emailAccountName As String
        Dim myKeywords As CKeywords

        If theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.NoExceptions Then
            Exit Function
        End If

        'Check the "TO" exception field first
        If theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.ExceptIfToContains Then
            pattern = theRule.ExceptionValue.ToLower

            Dim recipients As CKeywords
            Dim myString As String = olMailItem.To
            myString = LCase(myString)

            'Handle multiple email recipients
            recipients = New CKeywords
            recipients.KeywordListDelimiter = ";"
            recipients.KeywordList = myString

            For i As Integer = 0 To recipients.PhraseCount() - 1
                myString = recipients.PhraseItem(i)
                myString = StripQuotes(myString)

                bPassCheck = IsAMatch(myString, pattern)
                If bPassCheck Then
                    CheckForExceptions = True
                    Exit For
                End If
            Next

            myKeywords = Nothing

        ElseIf theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.ExceptIfSubjectContains Then
            ' The subject itself is split into CKeywords phrases, and each phrase is tested
            ' against the exception value. An exception such as "draft;internal" therefore applies
            ' when any phrase matches either alternative.
            pattern = theRule.ExceptionValue.ToLower

            sSubject = olMailItem.Subject
            sSubject = LCase(sSubject)

            Dim strPhrase As String
            Dim iCounter As Integer
            Dim iMatch As Integer

            myKeywords = New CKeywords
            myKeywords.KeywordList = sSubject

            For iCounter = 0 To myKeywords.PhraseCount() - 1
                strPhrase = myKeywords.PhraseItem(iCounter)

                iMatch = MyCompare(strPhrase, pattern)
                If iMatch Then
                    CheckForExceptions = True
                    Exit For
                Else
                    CheckForExceptions = False
                End If
            Next

            myKeywords = Nothing

        ElseIf theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.ExceptIfAccountNameContains Then
            ' Refreshes the m_email fields from this item before they are read below.
            FetchExceptionParameters(olMailItem)

            pattern = theRule.ExceptionValue.ToLower

            emailAccountName = m_emailAccountName

            emailAccountName = LCase(emailAccountName)

            Dim strPhrase As String
            Dim iCounter As Integer

            myKeywords = New CKeywords
            myKeywords.KeywordList = emailAccountName

            WriteToLog("CheckCC", "Looking for Account '" & pattern & "'")

            For iCounter = 0 To myKeywords.PhraseCount() - 1
                strPhrase = myKeywords.PhraseItem(iCounter)

                WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                bPassCheck = IsAMatch(strPhrase, pattern)
                If bPassCheck Then
                    CheckForExceptions = True
                    Exit For
                End If
            Next

            myKeywords = Nothing

        ElseIf theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.ExceptIfFromContains Then
            ' Checks the on-behalf-of address, the on-behalf-of name, the sender address and then
            ' the sender name, stopping at the first hit. found stays False when all four are
            ' empty.
            FetchExceptionParameters(olMailItem)

            pattern = theRule.ExceptionValue.ToLower
            'first check...for the sent on behalf of address 

            Dim iCounter As Integer
            Dim iFound As Integer
            Dim strPhrase As String
            Dim emailFromAddress2 As String

            If Not m_emailSentOnBehalfOfAddress = "" Then

                emailFromAddress2 = StripQuotes(m_emailSentOnBehalfOfAddress)

                emailFromAddress2 = LCase(emailFromAddress2)


                myKeywords = New CKeywords
                myKeywords.KeywordList = emailFromAddress2

                WriteToLog("CheckCC", "Looking for other From Address '" & pattern & "'")

                For iCounter = 0 To myKeywords.PhraseCount() - 1
                    strPhrase = myKeywords.PhraseItem(iCounter)

                    WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                    iFound = MyCompare(strPhrase, pattern)
                    If iFound Then
                        found = True
                        Exit For
                    End If
                Next

                myKeywords = Nothing

                WriteToLog("CheckCC", "Found: " & found)

            End If

            'Next check on the SentOnBehalfOfName
            If Not found Then
                If Not m_emailSentOnBehalfOfName = "" Then

                    emailFromAddress2 = StripQuotes(m_emailSentOnBehalfOfName)

                    emailFromAddress2 = LCase(emailFromAddress2)


                    myKeywords = New CKeywords
                    myKeywords.KeywordList = emailFromAddress2

                    WriteToLog("CheckCC", "Looking for other From Name '" & pattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        strPhrase = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                        iFound = MyCompare(strPhrase, pattern)
                        If iFound Then
                            found = True
                            Exit For
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & found)

                End If
            End If

            If Not found Then

                If Not m_emailFromAddress = "" Then


                    emailFromAddress2 = StripQuotes(m_emailFromAddress)

                    emailFromAddress2 = LCase(emailFromAddress2)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = emailFromAddress2

                    WriteToLog("CheckCC", "Looking for From Address '" & pattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        strPhrase = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                        iFound = MyCompare(strPhrase, pattern)
                        If iFound Then
                            found = True
                            Exit For
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & found)

                End If

            End If

            'Now check on the FromName which is more like an alias
            If Not found Then

                If Not m_emailFromName = "" Then

                    emailFromAddress2 = StripQuotes(m_emailFromName)

                    emailFromAddress2 = LCase(emailFromAddress2)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = emailFromAddress2
                    WriteToLog("CheckCC", "Looking for From Name '" & pattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        strPhrase = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                        iFound = MyCompare(strPhrase, pattern)
                        If iFound Then
                            found = True
                            Exit For
                        End If
                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & found)

                End If
            End If

            CheckForExceptions = found

        ElseIf theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.ExceptIfSentOnBehalfOfContains Then
            ' Only the on-behalf-of address and name are tested, address first.
            FetchExceptionParameters(olMailItem)

            pattern = theRule.ExceptionValue.ToLower

            Dim iCounter As Integer
            Dim iFound As Integer
            Dim strPhrase As String
            Dim emailFromAddress2 As String


            If Not m_emailSentOnBehalfOfAddress = "" Then

                emailFromAddress2 = StripQuotes(m_emailSentOnBehalfOfAddress)

                emailFromAddress2 = LCase(emailFromAddress2)

                myKeywords = New CKeywords
                myKeywords.KeywordList = emailFromAddress2

                WriteToLog("CheckCC", "Looking for other From Address '" & pattern & "'")

                For iCounter = 0 To myKeywords.PhraseCount() - 1
                    strPhrase = myKeywords.PhraseItem(iCounter)

                    WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                    iFound = MyCompare(strPhrase, pattern)
                    If iFound Then
                        found = True
                        Exit For
                    End If
                Next

                myKeywords = Nothing

                WriteToLog("CheckCC", "Found: " & found)
            End If

            'Next check on the SentOnBehalfOfName
            If Not found Then
                If Not m_emailSentOnBehalfOfName = "" Then


                    emailFromAddress2 = StripQuotes(m_emailSentOnBehalfOfName)

                    emailFromAddress2 = LCase(emailFromAddress2)

                    myKeywords = New CKeywords
                    myKeywords.KeywordList = emailFromAddress2

                    WriteToLog("CheckCC", "Looking for other From Name '" & pattern & "'")

                    For iCounter = 0 To myKeywords.PhraseCount() - 1
                        strPhrase = myKeywords.PhraseItem(iCounter)

                        WriteToLog("CheckCC", "Comparing with '" & strPhrase & "'")

                        iFound = MyCompare(strPhrase, pattern)
                        If iFound Then
                            found = True
                            Exit For
                        End If

                    Next

                    myKeywords = Nothing

                    WriteToLog("CheckCC", "Found: " & found)

                End If
            End If

            CheckForExceptions = found

        ElseIf theRule.ExceptionType = ComplianceCopiesShared.CRules.ExceptionType.ExceptIfPrivate Then
            ' Only Private sensitivity triggers this exception; any other sensitivity returns
            ' False.
            If olMailItem.Sensitivity = Outlook.OlSensitivity.olPrivate Then
                WriteToLog("YSItemEvent", "MailItem not BCC'ed because it is marked private")
                Return True
            End If
        End If

        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ComplianceCopies.CheckForExceptions")
    End Function

    ''' <summary>
    ''' Fills the five m_email fields for the item. It blanks them, saves the item to get an
    ''' EntryID, opens the item through Redemption, and reads the account, on-behalf-of and sender
    ''' data. A missing Sender is replaced by the current user from a SafeCurrentUser object, with
    ''' none of CheckCC's raw-address fallbacks.
    ''' </summary>
    Private Function FetchExceptionParameters(ByRef olMailItem As Object) As Boolean
        On Error Resume Next

        m_emailAccountName = ""
        m_emailSentOnBehalfOfAddress = ""
        m_emailSentOnBehalfOfName = ""
        m_emailFromAddress = ""
        m_emailFromName = ""

        WriteToLog("CheckCC", "Fetching EntryId")

        olMailItem.Save()

        WriteToLog("CheckCC", "Saved Item")

        Dim strEntryId As String
        Dim olApp As Outlook.Application
        Dim olNameSpace As Outlook.NameSpace
        Dim rdoSession As Redemption.RDOSession

        strEntryId = olMailItem.EntryID

        WriteToLog("CheckCC", "EntryId: " & strEntryId)

        'The first time through, the rdoSession doesn't exist and we need to create it.

        olApp = m_engine.olApp
        olNameSpace = olApp.Session
        ' Creates a new Redemption session on every call and uses it for this lookup. It becomes
        ' the shared m_rdoSession only if none exists yet, which FetchDefaultAccountName below
        ' needs.
        rdoSession = CreateObject("SSOutlook.SSRDOSession")
        rdoSession.MAPIOBJECT = olNameSpace.MAPIOBJECT
        If m_rdoSession Is Nothing Then m_rdoSession = rdoSession

        ' Resume Next covered only the save, the EntryID read and the session setup. Later
        ' failures go to the handler, and any fields not yet read stay blank.
        Err.Clear()
        On Error GoTo errHandler

        Dim myRdoMail As Redemption.RDOMail

        myRdoMail = rdoSession.GetMessageFromID(strEntryId)

        'Possible Bug: In Access 2013/Win 8.1, for POP, Activsync, and Imap accounts (or an X400 account) myRdoMail.Account
        '    is returning an account object when it appears it should be nothing.  SShell.pdf (page 282) says...
        '    "Note: The Account object is always defined for the Exchange or Microsoft Outlook accounts and undefined for the 
        '    POP3 and IMAP4 accounts as well as for any X400 accounts. Under Microsoft Outlook MAPI codebase, undefined Account 
        '    object means the default account. ..when the code checks whether the Account object was undefined, the "default" account 
        '    is returned by the Redemption."
        If myRdoMail.Account Is Nothing Then
            m_emailAccountName = FetchDefaultAccountName()

            WriteToLog("CheckCC", "Default AccountName: " & m_emailAccountName)
        Else
            m_emailAccountName = myRdoMail.Account.Name

            WriteToLog("CheckCC", "(non default) AccountName: " & m_emailAccountName)
        End If


        If myRdoMail.SentOnBehalfOf Is Nothing Then
            m_emailSentOnBehalfOfName = ""
            m_emailSentOnBehalfOfAddress = ""

            WriteToLog("CheckCC", "SentOnBehalfOf is nothing")
        Else
            m_emailSentOnBehalfOfName = myRdoMail.SentOnBehalfOf.Name
            m_emailSentOnBehalfOfAddress = myRdoMail.SentOnBehalfOf.SMTPAddress

            WriteToLog("CheckCC", "SentOnBehalfOfName: " & m_emailSentOnBehalfOfName)
            WriteToLog("CheckCC", "SentOnBehalfOfAddress: " & m_emailSentOnBehalfOfAddress)
        End If

        Dim su As Redemption.SafeCurrentUser

        ' The SafeCurrentUser object is released with Cleanup once its name and SMTP address are
        ' copied.
        If myRdoMail.Sender Is Nothing Then
            su = CreateObject("SSOutlook.SSSafeCurrentUser")

            m_emailFromName = su.Name
            m_emailFromAddress = su.SMTPAddress

            su.Cleanup()
            su = Nothing

            WriteToLog("CheckCC", "Default FromName: " & m_emailFromName)
            WriteToLog("CheckCC", "Default FromAddress: " & m_emailFromAddress)
        Else
            m_emailFromName = myRdoMail.Sender.Name
            m_emailFromAddress = myRdoMail.Sender.SMTPAddress

            WriteToLog("CheckCC", "(non default) FromName: " & m_emailFromName)
            WriteToLog("CheckCC", "(non default) FromAddress: " & m_emailFromAddress)
        End If

        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "ComplianceCopies.CheckCC")

    End Function

    Private Function StripQuotes(ByRef emailTo As String) As String
        'See if string starts or ends with quotes
        Dim sStart As String
        Dim sEnd As String
        Dim results As String


        sStart = Left(emailTo, 1)
        sEnd = Right(emailTo, 1)

        If sStart = "'" And sEnd = "'" Then
            results = Mid(emailTo, 2, Len(emailTo) - 2)
        Else
            results = emailTo
        End If

        Return results
    End Function

    ''' <summary>
    ''' Returns the name of the first account in Redemption's mail account order, a collection
    ''' numbered from 1. It requires m_rdoSession to be set. An error shows the last checkpoint and
    ''' leaves the result empty.
    ''' </summary>
    Private Function FetchDefaultAccountName() As String
        On Error GoTo errHandler
        FetchDefaultAccountName = ""
        Dim accounts As Redemption.RDOAccounts
        Dim accountsList As Redemption.RDOAccountOrderList
        Dim defaultAccount As Redemption.RDOAccount
        Dim iLastLineNumber As Integer = 10

        accounts = m_rdoSession.Accounts

        iLastLineNumber = 12
        accountsList = accounts.GetOrder(Redemption.rdoAccountCategory.acMail)
        iLastLineNumber = 14
        defaultAccount = accountsList.Item(1)
        iLastLineNumber = 16
        FetchDefaultAccountName = defaultAccount.Name()

        defaultAccount = Nothing
        accountsList = Nothing
        accounts = Nothing

        Exit Function
errHandler:
        YSUtil_MsgBox("Error occurred at line " & iLastLineNumber & ".  Reason: " & Err.Description, , "ComplianceCopies.FetchDefaultAccountName")
    End Function

    ''' <summary>
    ''' Walks the mail accounts from 1 to Count. At the first account whose current user's Address
    ''' matches emailFromAddress under MyCompare, it overwrites both ByRef arguments with that
    ''' user's name and SMTP address. emailFromAddress is MyCompare's pattern, so a ';' inside it
    ''' splits into alternatives. With no match, both arguments come back unchanged.
    ''' </summary>
    Private Sub GetSMTPAddressViaAccount(ByRef emailFromName As String, ByRef emailFromAddress As String)
        On Error GoTo errHandler

        Dim accounts As Redemption.RDOAccounts
        Dim accountsList As Redemption.RDOAccountOrderList
        Dim lCount As Integer
        Dim defaultAccount As Redemption.RDOAccount
        Dim rdoUser As Redemption.RDOAddressEntry
        Dim accountAddress As String
        Dim compareResult As Integer
        Dim iLastLineNumber As Integer

        accounts = m_rdoSession.Accounts
        accountsList = accounts.GetOrder(Redemption.rdoAccountCategory.acMail)

        WriteToLog("GetSMTPAddressViaAccount", "Looking for " & emailFromAddress)

        For lCount = 1 To accountsList.Count
            defaultAccount = accountsList.Item(lCount)
            rdoUser = defaultAccount.CurrentUser

            If Not rdoUser Is Nothing Then
                accountAddress = rdoUser.Address
                compareResult = MyCompare(accountAddress, emailFromAddress)

                WriteToLog("GetSMTPAddressViaAccount", "Comparing with " & accountAddress)

                If compareResult <> 0 Then
                    emailFromName = rdoUser.Name
                    emailFromAddress = rdoUser.SMTPAddress

                    rdoUser = Nothing
                    defaultAccount = Nothing

                    Exit For
                End If
            End If

            rdoUser = Nothing
            defaultAccount = Nothing
        Next

        accountsList = Nothing
        accounts = Nothing

        Exit Sub
errHandler:
        YSUtil_MsgBox("Error occurred at line " & iLastLineNumber & ".  Reason: " & Err.Description, , "ComplianceCopies.GetSMTPAddressViaAccount")
    End Sub

    ''' <summary>
    ''' Resolves the sender's address entry from SenderEntryID through the shared session. On
    ''' failure it shows the error and the entry id, then returns Nothing.
    ''' </summary>
    Private Function FetchAddressEntry(ByVal myRDOMail As Redemption.RDOMail) As Redemption.RDOAddressEntry
        On Error GoTo errHandler

        FetchAddressEntry = Nothing

        Return m_rdoSession.GetAddressEntryFromID(myRDOMail.SenderEntryID)

errHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "ComplianceCopies.FetchAddressEntry")
        YSUtil_MsgBox("More Information => SenderEntryId: '" & myRDOMail.SenderEntryID & "'", , "")
    End Function

    ''' <summary>
    ''' Returns True unconditionally. Each caller in this class runs its guarded step (the item
    ''' Save, the cleanup object or the Outbox deletion) only when this returns False.
    ''' </summary>
    Private Function BypassSecurity() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Creates a new CLog for each message and writes it under this module's section, tagged with
    ''' the calling method's name.
    ''' </summary>
    Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String)
        Dim objLog As ElnetoShared.CLog

        objLog = New ElnetoShared.CLog
        objLog.SaveMessage(m_section, functionName, msg, False)
        objLog = Nothing
    End Sub


End Class
