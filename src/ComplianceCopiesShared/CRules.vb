' Loads compliance-copy rules from an XML settings file into an ordered collection of CRule, and
' converts the integer condition, action and exception codes to and from their display text. Load
' calls LoadXMLFile, which finds the file path through a stored setting, reads the whole file and
' hands the text to ReadSettingsFromXML. That function replaces the rule collection and builds one
' CRule per child of the first ComplianceCopiesRules element. Count and Item read from that shared
' collection afterwards. Each Fetch...Text function and its matching Fetch...Id function use the
' same strings, so text produced by one maps back through the other.
Imports System.Collections.ObjectModel
Imports System.IO
Imports ElnetoShared
Imports System.Xml

Namespace ComplianceCopiesShared

    Public Class CRules
        ''' <summary>
        ''' Serves both as the section name for GetSetting and as the section passed to the log.
        ''' </summary>
        Private Const m_section As String = "ComplianceCopies"
        Private Const m_friendlyName As String = "Compliance Copies"
        ''' <summary>
        ''' Stays Nothing until ReadSettingsFromXML first runs, and each load replaces it with a new
        ''' collection.
        ''' </summary>
        Private m_rules As Collection(Of CRule)


        Public Enum ActionType
            CC = 1
            BCC
        End Enum

        Public Enum ConditionType
            ''' <summary>
            ''' Value 0 is also what FetchConditionTypeId returns for any text it does not
            ''' recognise.
            ''' </summary>
            AllEmails = 0 'Put at top because using this will remove the need for the rest of the rules, so no others will be before it
            IfToContains = 1
            IfSubjectContains
            IfAccountNameContains
            IfFromContains
            IfSentOnBehalfOfContains
        End Enum

        Public Enum ExceptionType
            ''' <summary>
            ''' FetchExceptionTypeText returns an empty string for this value.
            ''' </summary>
            NoExceptions = 0
            ExceptIfToContains = 1
            ExceptIfSubjectContains
            ExceptIfAccountNameContains
            ExceptIfFromContains
            ExceptIfSentOnBehalfOfContains
            ExceptIfPrivate
        End Enum

        ''' <summary>
        ''' Any code without its own branch, including 0 and unknown numbers such as 99, yields "All
        ''' Emails".
        ''' </summary>
        Public Shared Function FetchConditionTypeText(ByVal conditionType As Integer) As String
            Dim ruleConditionText As String = "All Emails"
            If conditionType = CRules.ConditionType.IfToContains Then
                ruleConditionText = "If 'To:' Contains"
            ElseIf conditionType = CRules.ConditionType.IfSubjectContains Then
                ruleConditionText = "If Subject Contains"
            ElseIf conditionType = CRules.ConditionType.IfAccountNameContains Then
                ruleConditionText = "If Account Name Contains"
            ElseIf conditionType = CRules.ConditionType.IfFromContains Then
                ruleConditionText = "If From Contains"
            ElseIf conditionType = CRules.ConditionType.IfSentOnBehalfOfContains Then
                ruleConditionText = "If Sent On Behalf Of Contains"
            End If
            Return ruleConditionText
        End Function

        ''' <summary>
        ''' Every code except 2 gives "CC", so the CC branch and the default produce the same text.
        ''' </summary>
        Public Shared Function FetchActionTypeText(ByVal actionType As Integer) As String
            Dim ruleActionText As String = "CC"
            If actionType = CRules.ActionType.CC Then
                ruleActionText = "CC"
            ElseIf actionType = CRules.ActionType.BCC Then
                ruleActionText = "BCC"
            End If
            Return ruleActionText
        End Function

        ''' <summary>
        ''' NoExceptions and any unknown code produce an empty string.
        ''' </summary>
        Public Shared Function FetchExceptionTypeText(ByVal exceptionType As Integer) As String
            Dim ruleExceptionText As String = ""
            If exceptionType = CRules.ExceptionType.ExceptIfToContains Then
                ruleExceptionText = "Except if 'To:' Contains"
            ElseIf exceptionType = CRules.ExceptionType.ExceptIfSubjectContains Then
                ruleExceptionText = "Except if Subject Contains"
            ElseIf exceptionType = CRules.ExceptionType.ExceptIfAccountNameContains Then
                ruleExceptionText = "Except if Account Name Contains"
            ElseIf exceptionType = CRules.ExceptionType.ExceptIfFromContains Then
                ruleExceptionText = "Except if From Contains"
            ElseIf exceptionType = CRules.ExceptionType.ExceptIfSentOnBehalfOfContains Then
                ruleExceptionText = "Except if Sent On Behalf Of Contains"
            ElseIf exceptionType = CRules.ExceptionType.ExceptIfPrivate Then
                ruleExceptionText = "Except if the message is marked Private"
            End If
            Return ruleExceptionText
        End Function

        ''' <summary>
        ''' The reverse of FetchConditionTypeText: "If Subject Contains" gives 2, which maps back to
        ''' the same text, while unmatched text falls back to AllEmails (0).
        ''' </summary>
        Public Shared Function FetchConditionTypeId(ByVal conditionTypeText As String) As Integer
            Dim ruleConditionType As Integer = CRules.ConditionType.AllEmails
            If conditionTypeText = "If 'To:' Contains" Then
                ruleConditionType = CRules.ConditionType.IfToContains
            ElseIf conditionTypeText = "If Subject Contains" Then
                ruleConditionType = CRules.ConditionType.IfSubjectContains
            ElseIf conditionTypeText = "If Account Name Contains" Then
                ruleConditionType = CRules.ConditionType.IfAccountNameContains
            ElseIf conditionTypeText = "If From Contains" Then
                ruleConditionType = CRules.ConditionType.IfFromContains
            ElseIf conditionTypeText = "If Sent On Behalf Of Contains" Then
                ruleConditionType = CRules.ConditionType.IfSentOnBehalfOfContains
            End If
            Return ruleConditionType
        End Function

        ''' <summary>
        ''' Text other than "BCC" falls back to CC (1).
        ''' </summary>
        Public Shared Function FetchActionTypeId(ByVal actionTypeText As String) As Integer
            Dim ruleActionType As Integer = CRules.ActionType.CC
            If actionTypeText = "CC" Then
                ruleActionType = CRules.ActionType.CC
            ElseIf actionTypeText = "BCC" Then
                ruleActionType = CRules.ActionType.BCC
            End If
            Return ruleActionType
        End Function

        ''' <summary>
        ''' Unmatched text, including an empty string, gives NoExceptions (0).
        ''' </summary>
        Public Shared Function FetchExceptionTypeId(ByVal ExceptionTypeText As String) As Integer
            Dim ruleExceptionType As Integer = CRules.ExceptionType.NoExceptions
            If ExceptionTypeText = "Except if 'To:' Contains" Then
                ruleExceptionType = CRules.ExceptionType.ExceptIfToContains
            ElseIf ExceptionTypeText = "Except if Subject Contains" Then
                ruleExceptionType = CRules.ExceptionType.ExceptIfSubjectContains
            ElseIf ExceptionTypeText = "Except if Account Name Contains" Then
                ruleExceptionType = CRules.ExceptionType.ExceptIfAccountNameContains
            ElseIf ExceptionTypeText = "Except if From Contains" Then
                ruleExceptionType = CRules.ExceptionType.ExceptIfFromContains
            ElseIf ExceptionTypeText = "Except if Sent On Behalf Of Contains" Then
                ruleExceptionType = CRules.ExceptionType.ExceptIfSentOnBehalfOfContains
            ElseIf ExceptionTypeText = "Except if the message is marked Private" Then
                ruleExceptionType = CRules.ExceptionType.ExceptIfPrivate
            End If
            Return ruleExceptionType
        End Function

        ''' <summary>
        ''' The index is zero-based, as in Collection(Of T). Call this only after a load has created
        ''' m_rules and with an index below Count.
        ''' </summary>
        Public Function Item(ByVal index As Integer) As CRule
            Return m_rules(index)
        End Function

        ''' <summary>
        ''' Returns 0 when no settings have been read yet.
        ''' </summary>
        Public Function Count() As Integer
            If m_rules IsNot Nothing Then
                Return m_rules.Count
            Else
                Return 0
            End If
        End Function

        Public Function Load() As Boolean
            Return LoadXMLFile()
        End Function
        ''' <summary>
        ''' Any runtime error jumps to ErrorHandler, which shows a message box; the function then
        ''' ends without setting a result and so returns False.
        ''' </summary>
        Private Function LoadXMLFile() As Boolean
            On Error GoTo ErrorHandler
            Dim settingsXML As String : Dim readSettingsStatus As Boolean = False
            Dim settingsFile As String : Dim settingsLocation As String
            Dim sReader As StreamReader

            'Check for file in default location
            settingsFile = CYSUtil.YSUtil_GetAppDataFolder(False) & "ComplianceCopiesSettings.xml"

            'Check for changed location
            settingsLocation = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FileSettingsLocation", settingsFile)
            ' GetSetting returns the default path when nothing is stored, so this is empty only if
            ' an empty location was saved; in that case no file is read and False is returned.
            If settingsLocation <> "" Then
                WriteToLog("LoadXMLFile", "Fetching file from " & settingsLocation)
                sReader = New StreamReader(settingsLocation)
                settingsXML = sReader.ReadToEnd()
                readSettingsStatus = ReadSettingsFromXML(settingsXML) 'This populates the rules
                WriteToLog("LoadXMLFile", "Read settings successfully: " & readSettingsStatus)
                sReader.Close() : sReader.Dispose() : sReader = Nothing
            End If
            ' Returns before the label, so the error handler runs only after an error.
            Return readSettingsStatus

ErrorHandler:
            Dim tmpMsg As String = "Error occurred.  Reason: " & Err.Description
            CYSUtil.YSUtil_MsgBox(tmpMsg, MsgBoxResult.Ok, "ComplianceCopies.LoadXMLFile")
        End Function

		''' <summary>
		''' tryAt records how far parsing got, and the error message reports it: 2 while parsing, 10
		''' while resetting the collection and 12 while reading rule nodes.
		''' </summary>
		Private Function ReadSettingsFromXML(ByRef theXMLString As String) As Boolean
            On Error GoTo ErrorHandler
            Dim rulesXML As XmlDocument = New XmlDocument

            Dim ruleNode As XmlNodeList
            Dim eRulesNode As XmlNode
            Dim i As Integer
            Dim n As XmlNode
            Dim x As CRule

            Dim tryAt As Integer = 2
			rulesXML.LoadXml(theXMLString)

			tryAt = 10
			If m_rules IsNot Nothing Then m_rules = Nothing
			' The old rules are dropped here, before any node is read. If a later step fails,
			' m_rules keeps only the rules added before the error.
			m_rules = New Collection(Of CRule)

			tryAt = 12
            ' Only the first ComplianceCopiesRules element is used. If none exists, eRulesNode is
            ' Nothing and reading its children raises an error that goes to the handler.
            ruleNode = rulesXML.GetElementsByTagName("ComplianceCopiesRules")
            eRulesNode = ruleNode.Item(0)

			' Counts from 1 so that ConditionId is the rule's 1-based position, while i - 1 picks
			' the zero-based child node.
			For i = 1 To eRulesNode.ChildNodes.Count

                n = eRulesNode.ChildNodes(i - 1)
                x = New CRule
                x.ConditionId = i
                ' Fields are read by child position, not by element name: child 0 is skipped and
                ' children 1 to 6 hold the condition, action and exception pairs. A non-numeric
                ' type value makes CInt fail and sends control to the handler.
                x.ConditionType = CInt(n.ChildNodes(1).InnerText)
                ' InnerText is already unescaped by XmlDocument, so XMLDecode only changes text
                ' that was encoded twice; for example, stored "&amp;lt;" arrives as "&lt;" and
                ' becomes "<".
                x.ConditionValue = XMLDecode(n.ChildNodes(2).InnerText)
                x.ActionType = CInt(n.ChildNodes(3).InnerText) 'Must be 1 or 2, 1 for cc, 2 for bcc
                x.ActionValue = XMLDecode(n.ChildNodes(4).InnerText)
                x.ExceptionType = CInt(n.ChildNodes(5).InnerText)
                x.ExceptionValue = XMLDecode(n.ChildNodes(6).InnerText)
                m_rules.Add(x)
                x = Nothing
                n = Nothing
            Next i

            Return True

' Shows two message boxes, the error with its tryAt stage and then the raw XML, and returns False.
ErrorHandler:
			Dim tmpMsg As String = "Error occurred at line " & tryAt & ".  Reason: " & Err.Description
			CYSUtil.YSUtil_MsgBox(tmpMsg, , "ComplianceCopies.ReadSettingsFromXML")
			tmpMsg = "XML Contents:" & theXMLString
			CYSUtil.YSUtil_MsgBox(tmpMsg, MsgBoxResult.Ok, "ComplianceCopies.ReadSettingsFromXML")
        End Function

        ''' <summary>
        ''' Shared so that callers writing the settings file can escape values; for example, "a&lt;b
        ''' &amp; c" becomes "a&amp;lt;b &amp;amp; c".
        ''' </summary>
        Public Shared Function XMLEncode(ByVal expression As String) As String
            Dim XMLEncodedText As String = expression
            ' The & must be replaced first. Otherwise the & inside the &lt; and &gt; entities
            ' added below would be escaped again.
            XMLEncodedText = Replace(XMLEncodedText, "&", "&amp;")
            XMLEncodedText = Replace(XMLEncodedText, "<", "&lt;")
            XMLEncodedText = Replace(XMLEncodedText, ">", "&gt;")
            Return XMLEncodedText
        End Function

        ''' <summary>
        ''' Undoes XMLEncode in reverse order, with &amp;amp; replaced last, so "&amp;amp;lt;"
        ''' becomes "&amp;lt;" and is not decoded a second time into "&lt;".
        ''' </summary>
        Private Function XMLDecode(ByVal expression As String) As String
			Dim XMLDecodedText As String = expression

			XMLDecodedText = Replace(XMLDecodedText, "&lt;", "<")
			XMLDecodedText = Replace(XMLDecodedText, "&gt;", ">")
			XMLDecodedText = Replace(XMLDecodedText, "&amp;", "&")
			Return XMLDecodedText
		End Function

		Private Sub WriteToLog(ByRef functionName As String, ByRef msg As String, Optional ByRef forceIt As Boolean = False)
			' A new CLog is created for each message, and every entry is filed under m_section.
			Dim logger As New CLog
			logger.SaveMessage(m_section, functionName, msg, forceIt)
			logger = Nothing
		End Sub

	End Class

End Namespace
