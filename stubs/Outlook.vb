' Stand-in for Microsoft.Office.Interop.Outlook: Outlook is a host program that can't be had here.
' It holds the members that the module calls, and the profile and message parts that the console
' host in stubs/EngineHost fills. NameSpace.MAPIOBJECT is the profile's MAPI session, which the
' Redemption stand-in reads.

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlSensitivity
        olPrivate = 2
    End Enum

    Public Enum OlDefaultFolders
        olFolderOutbox = 4
    End Enum

    Public Class Explorer
    End Class

    Public Class Inspector
    End Class

    Public Class Application
        Public ReadOnly Property Session As New [NameSpace]
    End Class

    Public Class [NameSpace]
        Public ReadOnly Property MAPIOBJECT As New MAPISession
    End Class

    ''' <summary>
    ''' The profile's MAPI session: its current user, its mail accounts in order, the address
    ''' entries it knows and the messages saved so far, by EntryID. The last one opened is the
    ''' process's session.
    ''' </summary>
    Public Class MAPISession
        Friend Shared Current As MAPISession
        Public Property CurrentUser As Redemption.RDOAddressEntry
        Public ReadOnly Property Accounts As New List(Of Redemption.RDOAccount)
        Public ReadOnly Property AddressEntries As New List(Of Redemption.RDOAddressEntry)
        Friend ReadOnly Messages As New Dictionary(Of String, OutlookItem)

        Public Sub New()
            Current = Me
        End Sub
    End Class

    ''' <summary>
    ''' What Outlook's mail and meeting items both have. Neither is the other: the module takes
    ''' the item as Object.
    ''' </summary>
    Public MustInherit Class OutlookItem
        Private ReadOnly m_session As MAPISession
        Private m_entryId As String = ""

        Protected Sub New(ByVal session As [NameSpace])
            m_session = session.MAPIOBJECT
            Recipients = New Recipients(m_session)
            MAPIOBJECT = New Redemption.RDOMail(m_session)
        End Sub

        Public Property Subject As String = ""
        Public Property Submitted As Boolean
        Public Property Sensitivity As OlSensitivity
        Public ReadOnly Property Recipients As Recipients

        ''' <summary>
        ''' What Redemption reads of the message: its sending account, its sender and whom it is
        ''' sent on behalf of.
        ''' </summary>
        Public ReadOnly Property MAPIOBJECT As Redemption.RDOMail

        ''' <summary>
        ''' The names of the To recipients, as Outlook shows them.
        ''' </summary>
        Public ReadOnly Property [To] As String
            Get
                Return String.Join("; ", From r In Recipients Where r.Type = 1 Select r.Name)
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return m_entryId
            End Get
        End Property

        Public Sub Save()
            If m_entryId = "" Then m_entryId = Guid.NewGuid().ToString("N").ToUpper()
            m_session.Messages(m_entryId) = Me
        End Sub
    End Class

    Public Class MailItem
        Inherits OutlookItem

        Public Sub New(ByVal session As [NameSpace])
            MyBase.New(session)
        End Sub
    End Class

    ''' <summary>
    ''' A meeting request being sent.
    ''' </summary>
    Public Class MeetingItem
        Inherits OutlookItem

        Public Sub New(ByVal session As [NameSpace])
            MyBase.New(session)
        End Sub
    End Class

    Public Class Recipients
        Inherits List(Of Recipient)
        Private ReadOnly m_session As MAPISession

        Friend Sub New(ByVal session As MAPISession)
            m_session = session
        End Sub

        Public Overloads Function Add(ByVal name As String) As Recipient
            Dim newRecipient As New Recipient(name, m_session)
            Add(newRecipient)
            Return newRecipient
        End Function
    End Class

    Public Class Recipient
        Private ReadOnly m_session As MAPISession

        Friend Sub New(ByVal name As String, ByVal session As MAPISession)
            Me.Name = name
            m_session = session
        End Sub

        Public ReadOnly Property Name As String
        ''' <summary>1 To, 2 CC, 3 BCC.</summary>
        Public Property Type As Integer = 1
        Public Property Resolved As Boolean

        ''' <summary>
        ''' A name resolves when it is an SMTP address or the name of an address entry of the
        ''' profile.
        ''' </summary>
        Public Function Resolve() As Boolean
            Resolved = Name Like "?*@?*.?*" Or m_session.AddressEntries.Exists(Function(e) e.Name = Name)
            Return Resolved
        End Function
    End Class

End Namespace
