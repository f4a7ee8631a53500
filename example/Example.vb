' The module's start: does the engine's part and no more. It fills the Outlook stand-in's Inbox
' with one received message a folder (subject: the folder's name; attachments: its files), loads
' the module through the engine stand-in, opens the explorer on them all and an inspector on the
' last, presses the button named and prints each reply that Outlook then shows.
Module Example

    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example.exe BUTTON-ID (1 to 4) MESSAGE-FOLDER...")
            Environment.Exit(2)
        End If
        Dim olApp As New Application("me@example.com")
        Dim engine As New CEngine(olApp)
        engine.LoadModule("CReplyWithAttachments_NET.CReplyWithAttachments")

        Dim inbox = olApp.GetNamespace("MAPI").GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Dim explorer = olApp.Explorers.Add(inbox)
        explorer.Display()
        Dim message As MailItem = Nothing
        For Each folder In args.Skip(1)
            message = inbox.Items.Add()
            message.Subject = Path.GetFileName(Path.GetFullPath(folder).TrimEnd("/"c))
            message.SenderEmailAddress = "sender@example.com"
            message.To = "me@example.com; colleague@example.com"
            For Each file In Directory.GetFiles(folder).OrderBy(Function(name) name)
                message.Attachments.Add(file)
            Next
            explorer.AddToSelection(message)
        Next
        message.Display()

        Dim shownBefore = olApp.Inspectors.Count
        engine.PressButton(CInt(args(0)))
        For i = shownBefore + 1 To olApp.Inspectors.Count
            Dim reply As MailItem = olApp.Inspectors(i).CurrentItem
            Console.WriteLine(reply.Subject + " -> " + reply.To)
            For j = 1 To reply.Attachments.Count
                Console.WriteLine("  " + reply.Attachments(j).FileName + " (" + CStr(reply.Attachments(j).Size) + " bytes)")
            Next
        Next
        engine.Shutdown()
    End Sub

End Module
