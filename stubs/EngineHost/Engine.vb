' The host example's engine: a plain stand-in for the Outlook add-in engine and for Outlook's part.
' It holds one Outlook profile, builds messages in it, and hands each message being sent to the
' modules subscribed to Send, as the engine does.
Imports ElnetoInterfaceEngine
Imports ElnetoInterfaceEngine.EventSelectors
Imports Microsoft.Office.Interop.Outlook
Imports Redemption

Public Class Engine
    Implements IEngineAPI

    Private ReadOnly m_profile As MAPISession
    Private ReadOnly m_subscriptions As New List(Of Tuple(Of IModuleAPI, EventSelectorType))

    ''' <summary>
    ''' user is "name;SMTP address[;Exchange address]": the profile's current user, and the
    ''' current user of each of its mail accounts, named in order by accounts ("A;B").
    ''' </summary>
    Public Sub New(ByVal user As String, ByVal accounts As String)
        m_profile = olApp.Session.MAPIOBJECT
        m_profile.CurrentUser = NewEntry(user)
        m_profile.AddressEntries.Add(m_profile.CurrentUser)
        For Each accountName As String In Split(accounts, ";")
            m_profile.Accounts.Add(New RDOAccount With {.Name = Trim(accountName), .CurrentUser = m_profile.CurrentUser})
        Next
    End Sub

    Public ReadOnly Property olApp As New Application Implements IEngineAPI.olApp

    Public Sub YSSubscribeToItemEvent(ByVal theModule As IModuleAPI, ByVal eventSelector As EventSelectorType, ByVal folderEntryId As String, ByVal folderStoreId As String) Implements IEngineAPI.YSSubscribeToItemEvent
        m_subscriptions.Add(Tuple.Create(theModule, eventSelector))
    End Sub

    ''' <summary>
    ''' Not reached while the module's BypassSecurity() is True.
    ''' </summary>
    Public Sub YSDeleteFromOutlookFolder(ByVal folder As OlDefaultFolders, ByVal subject As String) Implements IEngineAPI.YSDeleteFromOutlookFolder
    End Sub

    ''' <summary>
    ''' A message in the profile. toLine is ";"-separated. account names one of the profile's mail
    ''' accounts, or none (a POP or IMAP account). sender is "name;address", an address the
    ''' profile's address book has no entry for ("/..." for an Exchange address); when empty the
    ''' profile's user sends. onBehalfOf is "name;SMTP address". meeting makes it a meeting request.
    ''' </summary>
    Public Function CreateMessage(ByVal toLine As String, ByVal subject As String, Optional ByVal isPrivate As Boolean = False, Optional ByVal account As String = "", Optional ByVal sender As String = "", Optional ByVal onBehalfOf As String = "", Optional ByVal meeting As Boolean = False) As OutlookItem
        Dim mail As OutlookItem = If(meeting, New MeetingItem(olApp.Session), New MailItem(olApp.Session))
        mail.Subject = subject
        For Each address As String In Split(toLine, ";")
            If Trim(address) <> "" Then mail.Recipients.Add(Trim(address)).Resolve()
        Next
        If isPrivate Then mail.Sensitivity = OlSensitivity.olPrivate
        With mail.MAPIOBJECT
            .Account = m_profile.Accounts.Find(Function(a) a.Name = account)
            If onBehalfOf <> "" Then .SentOnBehalfOf = NewEntry(onBehalfOf)
            Dim from As RDOAddressEntry = If(sender = "", m_profile.CurrentUser, NewEntry(sender))
            .SenderName = from.Name
            .SenderEmailAddress = from.Address
            .SenderEmailType = If(from.Address.StartsWith("/"), "EX", "SMTP")
            .SenderEntryID = from.EntryID
        End With
        Return mail
    End Function

    ''' <summary>
    ''' Hands the message to YSItemEvent of each module subscribed to Send, and answers whether
    ''' it may go.
    ''' </summary>
    Public Function Send(ByVal mail As OutlookItem) As Boolean
        Dim cancel As Boolean = False
        For Each subscription In m_subscriptions
            If subscription.Item2 = EventSelectorType.EventSelectorType_service_Send Then
                subscription.Item1.YSItemEvent(subscription.Item2, mail, cancel, "", "")
            End If
        Next
        Return Not cancel
    End Function

    Private Shared Function NewEntry(ByVal text As String) As RDOAddressEntry
        Dim parts() As String = Split(text & ";;", ";")
        Dim address As String = If(parts(2) <> "", parts(2), parts(1))
        Return New RDOAddressEntry With {.Name = parts(0), .SMTPAddress = parts(1), .Address = address, .EntryID = Guid.NewGuid().ToString("N").ToUpper()}
    End Function

End Class
