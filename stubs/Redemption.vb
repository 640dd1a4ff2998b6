' Stand-in for Redemption, the MAPI library, which can't be had here. It reads the profile that
' the Outlook stand-in hands it through NameSpace.MAPIOBJECT: messages by EntryID, mail accounts,
' address entries and the current user.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoAccountCategory
        acMail = 2
    End Enum

    <ProgId("SSOutlook.SSRDOSession")>
    Public Class RDOSession
        Public Property MAPIOBJECT As MAPISession

        ''' <summary>
        ''' Raises an error when no message was saved under entryID.
        ''' </summary>
        Public Function GetMessageFromID(ByVal entryID As String) As RDOMail
            Return MAPIOBJECT.Messages(entryID).MAPIOBJECT
        End Function

        Public ReadOnly Property Accounts As RDOAccounts
            Get
                Return New RDOAccounts(MAPIOBJECT.Accounts)
            End Get
        End Property

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Return MAPIOBJECT.CurrentUser
            End Get
        End Property

        ''' <summary>
        ''' The profile's address entry with that ID, or Nothing.
        ''' </summary>
        Public Function GetAddressEntryFromID(ByVal entryID As String) As RDOAddressEntry
            Return MAPIOBJECT.AddressEntries.Find(Function(e) e.EntryID = entryID)
        End Function
    End Class

    Public Class RDOMail
        Private ReadOnly m_session As MAPISession

        Friend Sub New(ByVal session As MAPISession)
            m_session = session
        End Sub

        ''' <summary>The sending account; Nothing for a POP or IMAP account.</summary>
        Public Property Account As RDOAccount
        Public Property SentOnBehalfOf As RDOAddressEntry
        Public Property SenderName As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property SenderEmailType As String = ""
        Public Property SenderEntryID As String = ""

        ''' <summary>
        ''' The profile's address entry with the sender's entry ID; Nothing where it has none.
        ''' </summary>
        Public ReadOnly Property Sender As RDOAddressEntry
            Get
                Return New RDOSession With {.MAPIOBJECT = m_session}.GetAddressEntryFromID(SenderEntryID)
            End Get
        End Property
    End Class

    Public Class RDOAddressEntry
        Public Property Name As String = ""
        Public Property Address As String = ""
        Public Property SMTPAddress As String = ""
        Public Property EntryID As String = ""
    End Class

    Public Class RDOAccount
        Public Property Name As String = ""
        Public Property CurrentUser As RDOAddressEntry
    End Class

    Public Class RDOAccounts
        Private ReadOnly m_accounts As List(Of RDOAccount)

        Friend Sub New(ByVal accounts As List(Of RDOAccount))
            m_accounts = accounts
        End Sub

        ''' <summary>The accounts of the profile in their order; every account here is a mail account.</summary>
        Public Function GetOrder(ByVal category As rdoAccountCategory) As RDOAccountOrderList
            Return New RDOAccountOrderList(m_accounts)
        End Function
    End Class

    Public Class RDOAccountOrderList
        Private ReadOnly m_accounts As List(Of RDOAccount)

        Friend Sub New(ByVal accounts As List(Of RDOAccount))
            m_accounts = accounts
        End Sub

        ''' <summary>1-based.</summary>
        Public Function Item(ByVal index As Integer) As RDOAccount
            Return m_accounts(index - 1)
        End Function

        Public Function Count() As Integer
            Return m_accounts.Count
        End Function
    End Class

    ''' <summary>
    ''' The current user of the process's MAPI session, made with no arguments.
    ''' </summary>
    <ProgId("SSOutlook.SSSafeCurrentUser")>
    Public Class SafeCurrentUser
        Private m_user As RDOAddressEntry = MAPISession.Current.CurrentUser

        Public ReadOnly Property Name As String
            Get
                Return m_user.Name
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return m_user.SMTPAddress
            End Get
        End Property

        Public Sub Cleanup()
            m_user = Nothing
        End Sub
    End Class

End Namespace
