' The module's jobs, run through the engine stand-in that loads it as its host does. Tests share
' settings and the log, so they run one at a time; none takes a path that shows a prompt.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' A mailbox in the Outlook stand-in, with the module loaded and an explorer open on the Inbox.
Public Class Mailbox
    Implements IDisposable

    Public Const Section As String = "ReplyWithAttachments"
    Public ReadOnly Outlook As New Application("me@example.com")
    Public ReadOnly Engine As CEngine
    Public ReadOnly AddIn As IModuleAPI
    Public ReadOnly Inbox As MAPIFolder
    Public ReadOnly Explorer As Explorer
    ''' <summary>
    ''' Starts with AddInId because startup writes that key, so Dispose removes it along with
    ''' whatever Setting records.
    ''' </summary>
    Private ReadOnly m_settings As New List(Of String()) From {New String() {Section, "AddInId"}}

    ' With a monitor answer, the engine answers for the ReplyToAllMonitor module.
    Public Sub New(Optional ByVal monitorAnswer As String = Nothing)
        Engine = If(monitorAnswer Is Nothing, New CEngine(Outlook), New MonitorEngine(Outlook, monitorAnswer))
        ' The module is loaded before the explorer opens, so the engine's NewExplorer handler
        ' passes the new explorer to it; that is when the two explorer buttons (ids 1 and 3) are
        ' added.
        AddIn = Engine.LoadModule("CReplyWithAttachments_NET.CReplyWithAttachments")
        Inbox = Outlook.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Explorer = Outlook.Explorers.Add(Inbox)
        Explorer.Display()
    End Sub

    ' A received message, selected in the explorer; each file holds its own name as text.
    Public Function Receive(ByVal subject As String, ParamArray ByVal files As String()) As MailItem
        Receive = Inbox.Items.Add()
        Receive.Subject = subject
        Receive.SenderEmailAddress = "sender@example.com"
        Receive.To = "me@example.com; other@example.com"
        For Each name In files
            Dim file = Path.Combine(Path.GetTempPath(), name)
            IO.File.WriteAllText(file, "contents of " + name)
            Receive.Attachments.Add(file)
            IO.File.Delete(file)
        Next
        ' Selection keeps the order of the calls, so the explorer buttons see the messages in the
        ' order they were received.
        Explorer.AddToSelection(Receive)
    End Function

    Public Sub Setting(ByVal settingSection As String, ByVal key As String, ByVal value As String)
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), settingSection, key, value)
        ' Registry settings outlive the test, so each one is recorded here for Dispose to delete.
        m_settings.Add({settingSection, key})
    End Sub

    ' The monitor is asked where its DLL lies in the program's folder (the module's own where no
    ' program is the entry) and it is switched on under the shared section.
    Private Shared ReadOnly MonitorDll As String = Path.Combine(Path.GetDirectoryName(If(Reflection.Assembly.GetEntryAssembly(), GetType(CReplyWithAttachments).Assembly).Location), "ReplyToAllMonitor.dll")

    Public Sub InstallMonitor()
        ' Writes an empty file: only where the file lies is set up. Both the file and the setting
        ' are undone in Dispose.
        IO.File.WriteAllText(MonitorDll, "")
        Setting("ElnetoSoftware", "ReplyToAllMonitor", "True")
    End Sub

    ' The replies that inspectors show, oldest first.
    Public Function Replies() As List(Of MailItem)
        ' Only inspector items whose subject starts with "RE: " count, so an original opened with
        ' Display is left out; the order is the order in which the inspectors were added.
        Replies = New List(Of MailItem)
        For i = 1 To Outlook.Inspectors.Count
            Dim item = Outlook.Inspectors(i).CurrentItem
            If TypeOf item Is MailItem AndAlso item.Subject.StartsWith("RE: ") Then Replies.Add(item)
        Next
    End Function

    Public ReadOnly Property Drafts As Items
        Get
            ' MailItem.Save files an item that has no folder here, so the monitor tests count this
            ' folder to see whether a reply was kept.
            Return Outlook.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts).Items
        End Get
    End Property

    Public Shared Sub AssertCopies(ByVal original As MailItem, ByVal reply As MailItem)
        ' Attachments are compared by position, from 1, by file name and then by the bytes each
        ' saves to disk.
        Assert.Equal(original.Attachments.Count, reply.Attachments.Count)
        For i = 1 To original.Attachments.Count
            Assert.Equal(original.Attachments(i).FileName, reply.Attachments(i).FileName)
            Assert.Equal(Bytes(original.Attachments(i)), Bytes(reply.Attachments(i)))
        Next
    End Sub

    Private Shared Function Bytes(ByVal attachment As Attachment) As Byte()
        ' GetTempFileName already creates the file, and SaveAsFile overwrites it.
        Dim file = Path.GetTempFileName()
        attachment.SaveAsFile(file)
        Bytes = IO.File.ReadAllBytes(file)
        IO.File.Delete(file)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Shutdown comes first so the module stops before its settings go. File.Delete raises
        ' nothing when the file is absent, but DeleteSetting raises for a key that does not exist,
        ' hence the GetSetting check.
        Engine.Shutdown()
        IO.File.Delete(MonitorDll)
        For Each saved In m_settings
            If GetSetting(CYSUtil.YSUtil_GetAppTitle(), saved(0), saved(1)) <> "" Then DeleteSetting(CYSUtil.YSUtil_GetAppTitle(), saved(0), saved(1))
        Next
    End Sub
End Class

' An engine that answers for the ReplyToAllMonitor module and keeps what it was asked.
Public Class MonitorEngine
    Inherits CEngine

    Private ReadOnly m_answer As String
    ''' <summary>
    ''' Each text sent to ReplyToAllMonitor, in the order it came; the answer given back is always
    ''' the one passed in.
    ''' </summary>
    Public ReadOnly Asked As New List(Of String)

    Public Sub New(ByVal outlook As Application, ByVal answer As String)
        MyBase.New(outlook)
        m_answer = answer
    End Sub

    Public Overrides Function YSSendMessageToModule(ByVal moduleName As String, ByVal theMessage As String) As String
        ' Messages for any other module go to the base engine's lookup by registry name.
        If moduleName <> "ReplyToAllMonitor" Then Return MyBase.YSSendMessageToModule(moduleName, theMessage)
        Asked.Add(theMessage)
        Return m_answer
    End Function
End Class

Public Class StartTests

    <Fact>
    Public Sub LoadsByProgIdAndIdentifiesItself()
        Using box As New Mailbox()
            Assert.Equal("67", box.AddIn.Key)
            Assert.Equal("ReplyWithAttachments", box.AddIn.RegistryName)
            Assert.Equal("Reply With Attachments", box.AddIn.FriendlyName)
            Assert.Equal("", box.AddIn.User)
            Assert.Matches("^\d+\.\d+\.\d+\.\d+$", box.AddIn.Version)
        End Using
    End Sub

    <Fact>
    Public Sub StartupSavesTheAddInId()
        Using box As New Mailbox()
            Assert.Equal("67", GetSetting(CYSUtil.YSUtil_GetAppTitle(), Mailbox.Section, "AddInId"))
        End Using
    End Sub

    <Fact>
    Public Sub ShutdownLogsAndLetsGoOfTheEngine()
        Using box As New Mailbox()
            box.Engine.Shutdown()
            ' The log is appended to by every test; as they run one at a time, its last line is
            ' this shutdown's.
            Assert.EndsWith("Shutdown: ReplyWithAttachments is stopping", File.ReadAllLines(CYSUtil.LogFileName).Last())

            ' A startup after the shutdown takes the new engine, which then gets the buttons.
            Dim nextEngine As New CEngine(box.Outlook)
            ' nextEngine never loaded the module, so these calls go to it directly; the explorer
            ' buttons then land in nextEngine.Buttons, and 2 is the explorer pair alone.
            box.AddIn.YSStartup(nextEngine)
            box.AddIn.YSExplorerOpen(box.Explorer)
            Assert.Equal(2, nextEngine.Buttons.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MessagesAreAnsweredNoerror()
        Using box As New Mailbox()
            ' The engine finds the module by its RegistryName and passes the text through
            ' unchanged.
            Assert.Equal("noerror", box.Engine.YSSendMessageToModule("ReplyWithAttachments", "anything"))
        End Using
    End Sub

    <Fact>
    Public Sub ExplorerOpenReadsTheFoldersOpensTheRdoSessionAndAddsTwoButtons()
        Using box As New Mailbox()
            ' Only the explorer opened in the Mailbox constructor exists yet, so these are the two
            ' buttons of YSExplorerOpen.
            Assert.Equal({"1 Reply With Attachments", "3 Reply All With Attachments"}, box.Engine.Buttons.Select(Function(b) CStr(b.Id) + " " + b.Caption))
            Assert.All(box.Engine.Buttons, Sub(b) Assert.Same(box.Explorer, b.Window))

            ' Reads a private instance field by name through reflection, so renaming either field
            ' in the module breaks this test.
            Dim field = Function(name As String) box.AddIn.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box.AddIn)
            Dim drafts = box.Outlook.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
            Assert.Equal(drafts.EntryID, field("m_draftsFolderEntryId"))
            If Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then
                Assert.Same(box.Outlook.GetNamespace("MAPI").MAPIOBJECT, field("m_rdoSession").MAPIOBJECT)
            End If
        End Using
    End Sub

    <Fact>
    Public Sub InspectorOpenAddsTwoButtons()
        Using box As New Mailbox()
            box.Receive("Hello").Display()
            ' The first two buttons are the explorer's. Display runs Inspectors.Add, whose
            ' NewInspector event makes the engine call YSInspectorOpen, and then Shown makes that
            ' inspector the ActiveInspector.
            Dim added = box.Engine.Buttons.Skip(2)
            Assert.Equal({"2 Reply With Attachments", "4 Reply All With Attachments"}, added.Select(Function(b) CStr(b.Id) + " " + b.Caption))
            Assert.All(added, Sub(b) Assert.Same(box.Outlook.ActiveInspector, b.Window))
        End Using
    End Sub

End Class

Public Class ExplorerTests

    <Fact>
    Public Sub Button1RepliesToEachSelectedMessageFromLastToFirstWithCopies()
        Using box As New Mailbox()
            Dim withFiles = box.Receive("Report", "notes.txt", "figures.csv")
            Dim plain = box.Receive("Question")
            ' PressButton finds the last button with id 1 and calls its owner's YSButtonAction.
            box.Engine.PressButton(1)

            Dim replies = box.Replies()
            ' Report was selected first and Question second, yet Question's reply opens first, so
            ' replies(1) is Report's.
            Assert.Equal({"RE: Question", "RE: Report"}, replies.Select(Function(reply) reply.Subject))
            Assert.Equal("sender@example.com", replies(1).To)
            Mailbox.AssertCopies(withFiles, replies(1))
            Mailbox.AssertCopies(plain, replies(0))
        End Using
    End Sub

    <Fact>
    Public Sub ANonMailItemInTheSelectionIsSkipped()
        Using box As New Mailbox()
            ' The post item comes first in the selection; only the mail item after it gets a
            ' reply.
            box.Explorer.AddToSelection(box.Inbox.Items.Add(OlItemType.olPostItem))
            box.Receive("Report", "notes.txt")
            box.Engine.PressButton(1)
            Assert.Equal({"RE: Report"}, box.Replies().Select(Function(reply) reply.Subject))
        End Using
    End Sub

    <Fact>
    Public Sub Button3RepliesToAllAtOnceWhenNoWarningIsWanted()
        Using box As New Mailbox()
            ' With the warning off, button 3 replies at once and shows no prompt.
            box.Setting(Mailbox.Section, "ReplyToAllWarningWanted", "False")
            Dim original = box.Receive("Report", "notes.txt")
            box.Engine.PressButton(3)

            Dim reply = box.Replies().Single()
            Assert.Equal("sender@example.com; other@example.com", reply.To)
            Mailbox.AssertCopies(original, reply)
        End Using
    End Sub

    ' Without a monitor module, the engine answers "error".
    <Theory>
    <InlineData("Deny", False)>
    <InlineData(Nothing, True)>
    Public Sub Button3AsksTheMonitorWhichKeepsOrDeletesTheReply(ByVal answer As String, ByVal kept As Boolean)
        ' "Deny" comes back from MonitorEngine. With Nothing, Mailbox builds a plain CEngine,
        ' which answers "error" because no ReplyToAllMonitor module is loaded.
        Using box As New Mailbox(answer)
            box.InstallMonitor()
            box.Receive("Report", "notes.txt")
            box.Engine.PressButton(3)

            Assert.Equal(kept, box.Replies().Count = 1)
            ' One draft means the reply was saved and kept; none means nothing of it is left in
            ' Drafts.
            Assert.Equal(kept, box.Drafts.Count = 1)
        End Using
    End Sub

    <Fact>
    Public Sub MenuIds1And3DoWhatButtons1And3Do()
        Using box As New Mailbox()
            box.Setting(Mailbox.Section, "ReplyToAllWarningWanted", "False")
            Dim original = box.Receive("Report", "notes.txt")
            ' RunMenu finds the module by registry name and calls YSMenuAction with the id; the
            ' two replies open in this order.
            box.Engine.RunMenu("ReplyWithAttachments", 1)
            box.Engine.RunMenu("ReplyWithAttachments", 3)

            Dim replies = box.Replies()
            Assert.Equal({"sender@example.com", "sender@example.com; other@example.com"}, replies.Select(Function(reply) reply.To))
            Assert.All(replies, Sub(reply) Mailbox.AssertCopies(original, reply))
        End Using
    End Sub

End Class

Public Class InspectorTests

    <Fact>
    Public Sub Button2RepliesToTheOpenMessageWithCopies()
        Using box As New Mailbox()
            ' Other is selected in the explorer but never opened, so a single reply shows that
            ' button 2 takes the inspector's item, not the selection.
            box.Receive("Other")
            Dim original = box.Receive("Report", "notes.txt", "figures.csv")
            original.Display()
            box.Engine.PressButton(2)

            Dim reply = box.Replies().Single()
            Assert.Equal("RE: Report", reply.Subject)
            Mailbox.AssertCopies(original, reply)
        End Using
    End Sub

    <Fact>
    Public Sub ANonMailCurrentItemGetsNoReply()
        Using box As New Mailbox()
            box.Receive("Report", "notes.txt")
            ' The post item's inspector is shown last and so becomes the ActiveInspector, while
            ' Report stays selected in the explorer.
            box.Outlook.Inspectors.Add(box.Inbox.Items.Add(OlItemType.olPostItem)).Display()
            box.Engine.PressButton(2)
            Assert.Empty(box.Replies())
        End Using
    End Sub

    ' As from the explorer, the monitor installed and switched on under the shared section decides;
    ' without a monitor module loaded, the engine answers "error".
    <Theory>
    <InlineData("Allow", True)>
    <InlineData("Deny", False)>
    <InlineData(Nothing, True)>
    Public Sub Button4AsksTheMonitorWhichKeepsOrDeletesTheReply(ByVal answer As String, ByVal kept As Boolean)
        Using box As New Mailbox(answer)
            box.InstallMonitor()
            Dim original = box.Receive("Report", "notes.txt")
            original.Display()
            box.Engine.PressButton(4)

            Dim replies = box.Replies()
            Assert.Equal(kept, replies.Count = 1)
            Assert.Equal(kept, box.Drafts.Count = 1)
            If kept Then
                Assert.Equal("sender@example.com; other@example.com", replies.Single().To)
                Mailbox.AssertCopies(original, replies.Single())
            End If
            ' With Nothing, the engine is a plain CEngine and the cast would fail. Single also
            ' shows that the monitor is asked exactly once.
            If answer IsNot Nothing Then
                Assert.Matches("^ReplyToAllOccurring: \w+$", CType(box.Engine, MonitorEngine).Asked.Single())
            End If
        End Using
    End Sub

    <Fact>
    Public Sub MenuIds2And4DoWhatButtons2And4Do()
        Using box As New Mailbox()
            box.Setting(Mailbox.Section, "ReplyToAllWarningWanted", "False")
            Dim original = box.Receive("Report", "notes.txt")
            original.Display()
            box.Engine.RunMenu("ReplyWithAttachments", 2)
            ' The reply that menu 2 opened is now the active inspector, so the original is shown
            ' again before menu 4 acts on it.
            original.Display()
            box.Engine.RunMenu("ReplyWithAttachments", 4)

            Dim replies = box.Replies()
            ' Menu 2 gives the plain reply and menu 4 the reply to all, in the order they were
            ' run.
            Assert.Equal({"sender@example.com", "sender@example.com; other@example.com"}, replies.Select(Function(reply) reply.To))
            Assert.All(replies, Sub(reply) Mailbox.AssertCopies(original, reply))
        End Using
    End Sub

End Class
