' Stand-in for the Redemption RDO library: thin wrappers over the Outlook stand-in's session,
' folders, mail items and attachments. Only what src/ names; its RDO functions are not wired in.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderDrafts = 16
    End Enum

    <System.Runtime.InteropServices.ProgId("SSOutlook.SSRDOSession")> Public Class RDOSession
        ' The Outlook session that this one shares.
        Public Property MAPIOBJECT As Object

        Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder(MAPIOBJECT.GetDefaultFolder(CType(folderType, Outlook.OlDefaultFolders)))
        End Function

        ' Nothing here is encrypted, so an encrypted message decrypts to the same item.
        Public Function GetRDOObjectFromOutlookObject(ByVal item As Object, Optional ByVal encrypted As Boolean = False) As Object
            If encrypted Then Return New RDOEncryptedMessage(item)
            Return New RDOMail(item)
        End Function

        ''' <summary>
        ''' Takes only the message's entry ID. Redemption's GetMessageFromID also accepts optional
        ''' store entry ID and flags arguments.
        ''' </summary>
        Public Function GetMessageFromID(ByVal entryID As String) As RDOMail
            Return New RDOMail(MAPIOBJECT.GetItemFromID(entryID))
        End Function
    End Class

    Public Class RDOFolder
        Private ReadOnly m_folder As Outlook.MAPIFolder

        Friend Sub New(ByVal folder As Outlook.MAPIFolder)
            m_folder = folder
        End Sub

        Public ReadOnly Property Items As RDOItems
            Get
                Return New RDOItems(m_folder.Items)
            End Get
        End Property
    End Class

    Public Class RDOItems
        Private ReadOnly m_items As Outlook.Items

        Friend Sub New(ByVal items As Outlook.Items)
            m_items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As RDOMail
            Get
                Return New RDOMail(m_items(index))
            End Get
        End Property
    End Class

    Public Class RDOMail
        Friend ReadOnly OutlookItem As Object

        Friend Sub New(ByVal item As Object)
            OutlookItem = item
        End Sub

        Public ReadOnly Property Subject As String
            Get
                Return OutlookItem.Subject
            End Get
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return New RDOAttachments(OutlookItem.Attachments)
            End Get
        End Property
    End Class

    Public Class RDOEncryptedMessage
        Inherits RDOMail

        Friend Sub New(ByVal item As Object)
            MyBase.New(item)
        End Sub

        Public Function GetDecryptedMessage() As RDOMail
            Return New RDOMail(OutlookItem)
        End Function
    End Class

    Public Class RDOAttachments
        Private ReadOnly m_attachments As Outlook.Attachments

        Friend Sub New(ByVal attachments As Outlook.Attachments)
            m_attachments = attachments
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_attachments.Count
            End Get
        End Property

        ''' <summary>
        ''' Takes only an RDOAttachment and copies it whole. Redemption's Add also accepts other
        ''' sources, such as a file path, with optional type, position and display-name arguments.
        ''' </summary>
        Public Sub Add(ByVal source As RDOAttachment)
            m_attachments.AddCopy(source.OutlookAttachment)
        End Sub
    End Class

    Public Class RDOAttachment
        Friend ReadOnly OutlookAttachment As Outlook.Attachment

        Friend Sub New(ByVal attachment As Outlook.Attachment)
            OutlookAttachment = attachment
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return OutlookAttachment.DisplayName
            End Get
        End Property
    End Class

End Namespace
