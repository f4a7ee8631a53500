' Stand-in for Microsoft Outlook's object model (Microsoft.Office.Interop.Outlook): an in-memory
' mailbox with its default folders, explorer and inspector windows, mail items and attachments.
' Only the members that src/ calls, and the few that the example and tests use to set up mail.
Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlDefaultFolders
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderContacts = 10
        olFolderDrafts = 16
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olPostItem = 6
    End Enum

    Public Class Application
        Private ReadOnly m_session As [NameSpace]

        Public ReadOnly Property Explorers As New Explorers()
        Public ReadOnly Property Inspectors As New Inspectors(Me)
        ''' <summary>
        ''' Fixed here; Outlook reports the version that is installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0.0.0"
        Public ReadOnly Property ActiveExplorer As Explorer
        Public ReadOnly Property ActiveInspector As Inspector
        ' The window shown last, explorer or inspector.
        Public ReadOnly Property ActiveWindow As Object

        ' ownAddress is the mailbox's own address, which a reply to all leaves out.
        Public Sub New(ByVal ownAddress As String)
            m_session = New [NameSpace](Me, ownAddress)
        End Sub

        ''' <summary>
        ''' The type is ignored and the one session is returned whatever is asked; Outlook supports
        ''' only "MAPI" as the type.
        ''' </summary>
        Public Function GetNamespace(ByVal type As String) As [NameSpace]
            Return m_session
        End Function

        Friend Sub Shown(ByVal window As Object)
            _ActiveWindow = window
            If TypeOf window Is Explorer Then _ActiveExplorer = window Else _ActiveInspector = window
        End Sub
    End Class

    Public Class [NameSpace]
        Private ReadOnly m_folders As New Dictionary(Of OlDefaultFolders, MAPIFolder)
        Private ReadOnly m_storeId As String = Guid.NewGuid().ToString("N")

        Friend ReadOnly Property Application As Application
        Friend ReadOnly Property OwnAddress As String

        Friend Sub New(ByVal app As Application, ByVal ownAddress As String)
            Application = app
            Me.OwnAddress = ownAddress
        End Sub

        ' Stands for the MAPI session itself, which the RDO stand-in then works through.
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As OlDefaultFolders) As MAPIFolder
            If Not m_folders.ContainsKey(folderType) Then
                m_folders(folderType) = New MAPIFolder(Me, m_storeId)
            End If
            Return m_folders(folderType)
        End Function

        ''' <summary>
        ''' Searches only the default folders asked for so far, and only mail items in them, and
        ''' raises an ArgumentException when none matches; Outlook looks through the whole store and
        ''' raises a COM error instead.
        ''' </summary>
        Public Function GetItemFromID(ByVal entryID As String) As Object
            For Each folder In m_folders.Values
                For Each item In folder.Items.m_list
                    If TypeOf item Is MailItem AndAlso item.EntryID = entryID Then Return item
                Next
            Next
            Throw New ArgumentException("No item has the id " + entryID)
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Property EntryID As String = Guid.NewGuid().ToString("N")
        Public ReadOnly Property StoreID As String
        Public ReadOnly Property Items As Items
        Friend ReadOnly Property Session As [NameSpace]

        Friend Sub New(ByVal session As [NameSpace], ByVal storeId As String)
            Me.Session = session
            Me.StoreID = storeId
            Items = New Items(Me)
        End Sub
    End Class

    ' Outlook's collections count from 1.
    Public Class OutlookCollection(Of T)
        Friend ReadOnly m_list As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return m_list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return m_list(index - 1)
            End Get
        End Property
    End Class

    Public Class Items
        Inherits OutlookCollection(Of Object)

        Private ReadOnly m_folder As MAPIFolder

        Friend Sub New(ByVal folder As MAPIFolder)
            m_folder = folder
        End Sub

        ' A new item of the given type, filed in this folder.
        Public Function Add(Optional ByVal itemType As OlItemType = OlItemType.olMailItem) As Object
            Dim newItem As Object
            If itemType = OlItemType.olPostItem Then
                newItem = New PostItem()
            Else
                newItem = New MailItem(m_folder.Session)
            End If
            newItem.Parent = m_folder
            ' The item enters the folder at once; in Outlook an item made by Items.Add is in the
            ' folder only once it is saved.
            m_list.Add(newItem)
            Return newItem
        End Function
    End Class

    Public Class Explorers
        Public Event NewExplorer(ByVal explorer As Explorer)

        Public Function Add(ByVal folder As MAPIFolder) As Explorer
            Add = New Explorer(folder)
            RaiseEvent NewExplorer(Add)
        End Function
    End Class

    Public Class Explorer
        Public ReadOnly Property CurrentFolder As MAPIFolder
        Public ReadOnly Property Selection As New Selection()

        Friend Sub New(ByVal folder As MAPIFolder)
            CurrentFolder = folder
        End Sub

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return CurrentFolder.Session
            End Get
        End Property

        Public Sub AddToSelection(ByVal item As Object)
            Selection.m_list.Add(item)
        End Sub

        Public Sub Display()
            Session.Application.Shown(Me)
        End Sub
    End Class

    Public Class Selection
        Inherits OutlookCollection(Of Object)
    End Class

    Public Class Inspectors
        Inherits OutlookCollection(Of Inspector)

        Private ReadOnly m_app As Application

        Public Event NewInspector(ByVal inspector As Inspector)

        Friend Sub New(ByVal app As Application)
            m_app = app
        End Sub

        Public Function Add(ByVal item As Object) As Inspector
            Add = New Inspector(m_app, item)
            m_list.Add(Add)
            RaiseEvent NewInspector(Add)
        End Function
    End Class

    Public Class Inspector
        Private ReadOnly m_app As Application

        Public ReadOnly Property CurrentItem As Object

        Friend Sub New(ByVal app As Application, ByVal item As Object)
            m_app = app
            CurrentItem = item
        End Sub

        Public Sub Display()
            m_app.Shown(Me)
        End Sub
    End Class

    Public Class PostItem
        Public Property Subject As String = ""
        Public Property Parent As MAPIFolder
    End Class

    Public Class MailItem
        Private ReadOnly m_session As [NameSpace]

        Public Property Subject As String = ""
        Public Property Body As String = ""
        Public Property [To] As String = ""
        Public Property SenderEmailAddress As String = ""
        Public Property Parent As MAPIFolder
        Public ReadOnly Property EntryID As String = ""
        Public ReadOnly Property Attachments As New Attachments()
        Public ReadOnly Property PropertyAccessor As New PropertyAccessor()

        Friend Sub New(ByVal session As [NameSpace])
            m_session = session
        End Sub

        Public Function Reply() As MailItem
            Reply = New MailItem(m_session) With {.Subject = "RE: " + Subject, .To = SenderEmailAddress}
        End Function

        ' The sender and the other recipients, all but the mailbox's own address.
        Public Function ReplyAll() As MailItem
            ReplyAll = Reply()
            For Each recipient In [To].Split(";"c)
                recipient = recipient.Trim()
                If recipient <> "" And Not recipient.Equals(m_session.OwnAddress, StringComparison.OrdinalIgnoreCase) Then
                    ReplyAll.To += "; " + recipient
                End If
            Next
        End Function

        ' An item that is in no folder yet is filed in Drafts.
        Public Sub Save()
            If Parent Is Nothing Then
                Parent = m_session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
                Parent.Items.m_list.Add(Me)
            End If
            If _EntryID = "" Then _EntryID = Guid.NewGuid().ToString("N")
        End Sub

        Public Sub Display()
            m_session.Application.Inspectors.Add(Me).Display()
        End Sub

        ''' <summary>
        ''' The item is only dropped from its folder; Outlook's Delete normally moves it to Deleted
        ''' Items.
        ''' </summary>
        Public Sub Delete()
            If Parent IsNot Nothing Then Parent.Items.m_list.Remove(Me)
            Parent = Nothing
        End Sub
    End Class

    Public Class Attachments
        Inherits OutlookCollection(Of Attachment)

        ' Takes the file's name and bytes at once, so the file may go right after.
        Public Function Add(ByVal source As String) As Attachment
            Add = New Attachment(Path.GetFileName(source), File.ReadAllBytes(source))
            m_list.Add(Add)
        End Function

        Friend Sub AddCopy(ByVal source As Attachment)
            m_list.Add(New Attachment(source.FileName, source.m_bytes))
        End Sub
    End Class

    Public Class Attachment
        Friend ReadOnly m_bytes As Byte()

        Public ReadOnly Property FileName As String

        Friend Sub New(ByVal name As String, ByVal bytes As Byte())
            FileName = name
            m_bytes = bytes
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return FileName
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return m_bytes.Length
            End Get
        End Property

        Public Sub SaveAsFile(ByVal path As String)
            File.WriteAllBytes(path, m_bytes)
        End Sub
    End Class

    ' Holds no MAPI properties: asking for one raises, as Outlook does for a property not set.
    Public Class PropertyAccessor
        Public Function GetProperty(ByVal schemaName As String) As Object
            Throw New System.Runtime.InteropServices.COMException("The property " + schemaName + " is not set.")
        End Function
    End Class

End Namespace
