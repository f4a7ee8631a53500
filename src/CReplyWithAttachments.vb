' Adds Reply and Reply All buttons to Outlook explorer and inspector windows that build a reply
' carrying copies of the original message's attachments, as a module the host engine drives
' through IModuleAPI. The engine must call YSStartup first to hand over the engine object. Then
' YSExplorerOpen caches default folder ids, opens a Redemption session over Outlook's MAPI session
' when the network is up, and adds the explorer buttons, while YSInspectorOpen adds the inspector
' buttons. A click reaches YSButtonAction by button id and goes to the explorer path, which
' handles every selected mail item, or to the inspector path, which handles the open item. Both
' copy attachments through temporary files, and for Reply All they ask a reply monitor module or
' the user before the reply is shown or deleted.
Imports System.Reflection
Imports Microsoft.Office.Interop.Outlook
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports HookLibrary
Imports System.Runtime.InteropServices
Imports System.IO
Imports ElnetoInterfaceEngine.EventSelectors
Imports ElnetoInterfaceEngine
Imports ElnetoShared
Imports System.Text.RegularExpressions

''' <summary>
''' The ProgId lets the host create this class through COM. Every IModuleAPI member is private, so
''' the engine reaches them only through the interface.
''' </summary>
<ProgId("CReplyWithAttachments_NET.CReplyWithAttachments")> Public Class CReplyWithAttachments
    Implements IModuleAPI

    ''' <summary>
    ''' Returned as the module Key and saved to the registry at startup, both as the text "67".
    ''' </summary>
    Private Const m_addInId As Integer = 67

    ''' <summary>
    ''' Serves as the registry section for this module's settings and as the tag on the plain Reply
    ''' buttons.
    ''' </summary>
    Private Const m_section As String = "ReplyWithAttachments"
    Private Const m_friendlyName As String = "Reply With Attachments"

    'Preference key names

    Public Const m_prefInitializeWanted As String = "InitializeWanted"

    ''' <summary>
    ''' Explorer buttons use the odd ids 1 and 3 and inspector buttons the even ids 2 and 4.
    ''' YSButtonAction tells the four actions apart only by these numbers, so they must stay
    ''' distinct.
    ''' </summary>
    Private Const m_explorerReplyWithAttachmentsButtonId As Integer = 1
    Private Const m_explorerReplyAllWithAttachmentsButtonId As Integer = 3
    Private Const m_inspectorReplyWithAttachmentsButtonId As Integer = 2
    Private Const m_inspectorReplyAllWithAttachmentsButtonId As Integer = 4

    Private m_engine As IEngineAPI
    ''' <summary>
    ''' Stays Nothing until YSExplorerOpen runs with the network available. It is handed to every
    ''' CRealAttachments instance and used by FetchRDOMail.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession

    Private m_olVersion As Integer

    'Default folder info.
    Private m_outboxFolderEntryId As String
    ''' <summary>
    ''' Filled from the session's default folders each time an explorer opens.
    ''' </summary>
    Private m_sentItemsFolderEntryId As String
    Private m_sentItemsFolderStoreId As String
    Private m_contactsFolderEntryId As String
    Private m_contactsFolderStoreId As String
    Private m_draftsFolderEntryId As String
    Private m_draftsFolderStoreId As String

    ''' <summary>
    ''' Delegates to the shutdown routine so that teardown also drops the engine reference.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        IModuleAPI_YSShutdown()
    End Sub

    ''' <summary>
    ''' The numeric add-in id, returned as a string.
    ''' </summary>
    Private ReadOnly Property [Key]() As String Implements IModuleAPI.Key
        Get
            [Key] = CStr(m_addInId)
        End Get
    End Property

    Private ReadOnly Property RegistryName() As String Implements IModuleAPI.RegistryName
        Get
            RegistryName = m_section
        End Get
    End Property

    Private ReadOnly Property FriendlyName() As String Implements IModuleAPI.FriendlyName
        Get
            FriendlyName = m_friendlyName
        End Get
    End Property

    Private ReadOnly Property User() As String Implements IModuleAPI.User
        Get
            ' Taken from the volume license data. EnsureSettings compares this value with a fixed
            ' name.
            User = CYSUtil.YSUtil_GetUserNameFromVolumeLicenses()
        End Get
    End Property

    Private ReadOnly Property Version() As String Implements IModuleAPI.Version
        Get
            Version = My.Application.Info.Version.ToString()
        End Get
    End Property


    ''' <summary>
    ''' Stores the engine passed in on the first call only, so later calls don't replace it.
    ''' Everything else in the module reads olApp and the button helpers from this engine, so this
    ''' must run before any other member.
    ''' </summary>
    Private Function IModuleAPI_YSStartup(ByRef engine As Object) As Integer Implements IModuleAPI.YSStartup
        On Error GoTo ErrorHandler

        If m_engine Is Nothing Then
            m_engine = CType(engine, IEngineAPI)
        End If

        ' Records the add-in id under the application title and this module's section.
        SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "AddInId", CStr(m_addInId))

        IModuleAPI_YSStartup = 0

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "ReplyWithAttachments.Startup")
        Err.Clear()
    End Function

    ''' <summary>
    ''' Clearing m_engine means any later button action fails in its error handler until YSStartup
    ''' runs again.
    ''' </summary>
    Private Function IModuleAPI_YSShutdown() As Integer Implements IModuleAPI.YSShutdown
        On Error GoTo ErrorHandler

        WriteToLog("Shutdown", "ReplyWithAttachments is stopping")

        'Reset all of the variables so we are all clean if we get re-instantiated
        m_engine = Nothing

        Exit Function
ErrorHandler:
        Err.Clear()
    End Function

    Private Function IModuleAPI_YSSendMessage(ByRef theMessage As String) As String Implements IModuleAPI.YSSendMessage
        On Error GoTo ErrorHandler

        ' Accepts any message and always answers "noerror". The handler below is never reached
        ' from this line.
        Return "noerror"

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.SendMesssage")
    End Function

    ''' <summary>
    ''' Runs for each explorer that opens. It refreshes the cached folder ids, opens the Redemption
    ''' session and adds this module's two explorer buttons.
    ''' </summary>
    Private Function IModuleAPI_YSExplorerOpen(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerOpen
        On Error GoTo ErrorHandler

        Dim olFolder As MAPIFolder
        Dim olApp As Application
        Dim olMapi As [NameSpace]
        Dim contactsFolder As MAPIFolder
        Dim draftsFolder As MAPIFolder
        Dim outboxFolder As MAPIFolder
        Dim lineNumber As Integer

        lineNumber = 2

        'Get some additional necessary folder entryIDs and store IDs.
        EnsureSettings()

        lineNumber = 40
        'Outbox
        outboxFolder = explorer.Session.GetDefaultFolder(OlDefaultFolders.olFolderOutbox)

        lineNumber = 42
        m_outboxFolderEntryId = outboxFolder.EntryID
        outboxFolder = Nothing

        'Sent items
        lineNumber = 60
        olFolder = explorer.Session.GetDefaultFolder(OlDefaultFolders.olFolderSentMail)

        lineNumber = 62
        m_sentItemsFolderEntryId = olFolder.EntryID

        lineNumber = 64
        m_sentItemsFolderStoreId = olFolder.StoreID
        olFolder = Nothing

        'Contacts
        lineNumber = 60
        contactsFolder = explorer.Session.GetDefaultFolder(OlDefaultFolders.olFolderContacts)
        lineNumber = 62
        m_contactsFolderEntryId = contactsFolder.EntryID
        lineNumber = 64
        m_contactsFolderStoreId = contactsFolder.StoreID
        olFolder = Nothing

        'Drafts
        lineNumber = 60
        draftsFolder = explorer.Session.GetDefaultFolder(OlDefaultFolders.olFolderDrafts)
        lineNumber = 62
        m_draftsFolderEntryId = draftsFolder.EntryID
        lineNumber = 64
        m_draftsFolderStoreId = draftsFolder.StoreID
        olFolder = Nothing

        lineNumber = 100

        olApp = m_engine.olApp
        olMapi = m_engine.olApp.GetNamespace("MAPI")

        ' Without the network the Redemption session is not created and m_rdoSession keeps its
        ' previous value, which may be Nothing.
        If My.Computer.Network.IsAvailable Then
            lineNumber = 110
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            ' Sharing Outlook's MAPIOBJECT makes the Redemption session work on the same logged-on
            ' profile as Outlook.
            m_rdoSession.MAPIOBJECT = olMapi.MAPIOBJECT
        End If

        ' The tag and caption passed for Reply All differ from the plain Reply button's, so the
        ' two buttons stay separate in the host's settings and UI.
        m_engine.YSAddButtonExplorer(Me, m_explorerReplyWithAttachmentsButtonId, 0, m_friendlyName, , explorer, m_section, m_friendlyName)
        m_engine.YSAddButtonExplorer(Me, m_explorerReplyAllWithAttachmentsButtonId, 0, "Reply All With Attachments", , explorer, "ReplyAllWithAttachments", "Reply All With Attachments")

        olMapi = Nothing
        olApp = Nothing

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.ExplorerOpen")
    End Function
    Private Function IModuleAPI_YSExplorerClose(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerClose
    End Function
    Private Function IModuleAPI_YSExplorerActivate(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerActivate
    End Function
    Private Function IModuleAPI_YSExplorerDeactivate(ByVal explorer As Explorer) As Integer Implements IModuleAPI.YSExplorerDeactivate
    End Function

    ''' <summary>
    ''' Adds the inspector copies of both buttons, with ids 2 and 4, to each inspector that opens.
    ''' </summary>
    Private Function IModuleAPI_YSInspectorOpen(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorOpen
        On Error GoTo ErrorHandler

        m_engine.YSAddButtonInspector(Me, m_inspectorReplyWithAttachmentsButtonId, 0, m_friendlyName, , inspector, m_section, m_friendlyName)
        m_engine.YSAddButtonInspector(Me, m_inspectorReplyAllWithAttachmentsButtonId, 0, "Reply All With Attachments", , inspector, "ReplyAllWithAttachments", "Reply All With Attachments")

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.YSInspectorOpen")
    End Function
    Private Function IModuleAPI_YSInspectorClose(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorClose
    End Function
    Private Function IModuleAPI_YSInspectorActivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorActivate
    End Function
    Private Function IModuleAPI_YSInspectorDeactivate(ByVal inspector As Inspector) As Integer Implements IModuleAPI.YSInspectorDeactivate
    End Function

    ''' <summary>
    ''' Dispatches a click by id. Ids other than 1 to 4 fall through and do nothing. CancelDefault
    ''' is never changed here.
    ''' </summary>
    Private Function IModuleAPI_YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSButtonAction
        On Error GoTo ErrorHandler

        Dim olCurrentInspector As Inspector
        Dim olCurrentExplorer As Explorer
        Dim olSelection As Selection
        Dim olApp As Application
        Dim numberOfEmailsSelected As Integer
        Dim olItem As Object
        Dim lineNumber As Integer

        lineNumber = 2

        olApp = m_engine.olApp

        ' The selection count is read here only for the log. ReplyWithAttachmentsFromExplorer
        ' reads the selection again itself.
        If buttonId = m_explorerReplyWithAttachmentsButtonId Then
            olCurrentExplorer = olApp.ActiveExplorer
            olSelection = olCurrentExplorer.Selection
            numberOfEmailsSelected = olSelection.Count
            WriteToLog("YSButtonAction", "ButtonId: " + CStr(buttonId) + "; NumberOfEmailsSelected: " + CStr(numberOfEmailsSelected))
            Call ReplyWithAttachmentsFromExplorer(False)
            olSelection = Nothing
            olCurrentExplorer = Nothing
        ElseIf buttonId = m_explorerReplyAllWithAttachmentsButtonId Then
            olCurrentExplorer = olApp.ActiveExplorer
            olSelection = olCurrentExplorer.Selection
            numberOfEmailsSelected = olSelection.Count
            WriteToLog("YSButtonAction", "ButtonId: " + CStr(buttonId) + "; NumberOfEmailsSelected: " + CStr(numberOfEmailsSelected))
            Call ReplyWithAttachmentsFromExplorer(True)
            olSelection = Nothing
            olCurrentExplorer = Nothing
        ElseIf buttonId = m_inspectorReplyWithAttachmentsButtonId Then
            ' FetchCurrentItem receives the active inspector and falls back to other routes if
            ' that inspector's item can't be read.
            olCurrentInspector = olApp.ActiveInspector

            olItem = FetchCurrentItem(olCurrentInspector)

            Call ReplyWithAttachmentsFromInspector(False, olItem)

            olItem = Nothing
            olCurrentInspector = Nothing

        ElseIf buttonId = m_inspectorReplyAllWithAttachmentsButtonId Then
            olCurrentInspector = olApp.ActiveInspector

            olItem = FetchCurrentItem(olCurrentInspector)
            Call ReplyWithAttachmentsFromInspector(True, olItem)

            olItem = Nothing
            olCurrentInspector = Nothing
        End If

        olApp = Nothing

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " + CStr(lineNumber) + ".  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.YSButtonAction")
        Err.Clear()
    End Function


    ''' <summary>
    ''' Replies to each selected item, but only when its type name is "MailItem". It returns True
    ''' unless an error occurs. The handler ends the whole loop, so the items not yet handled get no
    ''' reply.
    ''' </summary>
    Private Function ReplyWithAttachmentsFromExplorer(ByVal ReplyToAllRecipients As Boolean) As Boolean
        On Error GoTo ErrorHandler

        ReplyWithAttachmentsFromExplorer = True

        Dim olApp = m_engine.olApp
        Dim olCurrentExplorer As Explorer = olApp.ActiveExplorer
        Dim olSelection As Selection = olCurrentExplorer.Selection
        Dim numberOfEmailsSelected As Integer = olSelection.Count
        Dim i As Integer
        Dim olItem As Object
        Dim olMailItem As Outlook.MailItem
        Dim myResponse As Outlook.MailItem
        Dim okToProceed As Boolean
        Dim myReplyAction As String
        Dim ReplyToAllMonitorExists As Boolean
        Dim ReplyToAllMonitorEnabled As Boolean
        Dim ReplyToAllMonitorPath As String

        'Correct order...work from back to front
        For i = numberOfEmailsSelected To 1 Step -1
            ' Selection is 1-based, so the loop runs from Count down to 1. For example, with three
            ' selected items the replies open in the order 3, 2, 1.
            olItem = olSelection.Item(i)
            If CYSUtil.OutlookTypeName(olItem) = "MailItem" Then
                olMailItem = olItem

                If ReplyToAllRecipients Then
                    myResponse = olMailItem.ReplyAll
                Else
                    myResponse = olMailItem.Reply
                End If

                ' Attachments are copied into the reply before any Reply All check, so a reply
                ' that is later deleted has already received them.
                okToProceed = AttachmentsCopyOlMailItem(olMailItem, myResponse)

                If ReplyToAllRecipients Then
                    ' The string setting is converted to Boolean here. "True" or "False" parses,
                    ' but any other value raises and goes to the handler.
                    If GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "ReplyToAllWarningWanted", "True") Then
                        myReplyAction = ""
                        ReplyToAllMonitorExists = False
                        ' The monitor counts as present only if its DLL sits in the same directory
                        ' as this assembly.
                        ReplyToAllMonitorPath = My.Application.Info.DirectoryPath + "\" + "ReplyToAllMonitor.dll"
                        If System.IO.File.Exists(ReplyToAllMonitorPath) Then
                            ReplyToAllMonitorExists = True
                        End If
                        ' The monitor switch is read from a section shared with other modules, not
                        ' from this module's section, and defaults to "False".
                        ReplyToAllMonitorEnabled = CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "ElnetoSoftware", "ReplyToAllMonitor", "False"))
                        If ReplyToAllMonitorExists And ReplyToAllMonitorEnabled Then
                            With myResponse
                                ' The reply is saved first so that it has an EntryID to pass to
                                ' the monitor. A reply that was never saved has none.
                                .Save()
                                ' Adds a space and then removes it, so the subject ends as it
                                ' began. For example, "Re: Plan" becomes "Re: Plan " and then "Re:
                                ' Plan" again.
                                .Subject = (.Subject + " ")
                                Dim mySubject As String = .Subject
                                .Subject = mySubject.Substring(0, mySubject.Length - 1)
                                ' The monitor module's answer string becomes the reply action, and
                                ' only "Allow" or "error" lets the reply be shown.
                                myReplyAction = m_engine.YSSendMessageToModule("ReplyToAllMonitor", "ReplyToAllOccurring: " + .EntryID)
                                WriteToLog("ReplywithAttachmentsFromExplorer", "RTAM Response: " + myReplyAction)
                            End With
                        Else
                            ' If the user answers No, myReplyAction stays empty, which leads to
                            ' the reply being deleted below.
                            Dim result As MsgBoxResult = MsgBox("Are you sure you want to reply to everyone?", MsgBoxStyle.YesNo, m_friendlyName)
                            If result = MsgBoxResult.Yes Then
                                myReplyAction = "Allow"
                            End If
                        End If
                    Else
                        myReplyAction = "Allow"
                    End If
                Else
                    myReplyAction = "Allow"
                End If

                ' Both "Allow" and "error" display the reply. Any other value, including the empty
                ' string, deletes it, and that includes the copy saved for the monitor.
                If myReplyAction = "Allow" Or myReplyAction = "error" Then
                    myResponse.Display()
                Else
                    myResponse.Delete()
                End If

                myResponse = Nothing
            End If
            olMailItem = Nothing
            olItem = Nothing
        Next i

        olSelection = Nothing
        olCurrentExplorer = Nothing
        olApp = Nothing

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "ReplyWithAttachments.ReplyWithAttachmentsFromExplorer")
    End Function

    ''' <summary>
    ''' Handles the single item from an inspector. It returns False if an error reaches the handler
    ''' and True otherwise, even when the item is not a mail item and nothing is done.
    ''' </summary>
    Private Function ReplyWithAttachmentsFromInspector(ByVal ReplyToAllRecipients As Boolean, ByVal olMailToRespondFrom As Object) As Boolean
        On Error GoTo ErrorHandler

        ReplyWithAttachmentsFromInspector = False

        Dim olMailItem As Outlook.MailItem
        Dim myResponse As MailItem
        Dim myReplyAction As String
        Dim myResponseBody As String

        ' Only items whose type name is "MailItem" get a reply. Other items skip straight to the
        ' cleanup.
        If CYSUtil.OutlookTypeName(olMailToRespondFrom) = "MailItem" Then
            olMailItem = olMailToRespondFrom

            If ReplyToAllRecipients Then
                myResponse = olMailItem.ReplyAll
            Else
                myResponse = olMailItem.Reply
            End If

            ' Unlike the explorer path, a failed attachment copy is reported to the user here, and
            ' the reply still goes ahead.
            If Not AttachmentsCopyOlMailItem(olMailItem, myResponse) Then
                WriteToLog("ReplyWithAttachmentsFromInspector", "There was an error copying the original attachments from the email.")
                MsgBox("There was an error copying the original attachments from the email. You can try attaching them manually.", MsgBoxStyle.OkOnly, m_friendlyName)
            End If

            If ReplyToAllRecipients Then
                myReplyAction = ""
                ' The same settings decide as on the explorer path: with the warning turned off
                ' the reply is allowed; else the monitor is asked when its DLL sits beside this
                ' assembly and it is switched on under the shared section. The strings are
                ' converted to Boolean, so a value that doesn't parse raises and goes to the handler.
                If Not CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "ReplyToAllWarningWanted", "True")) Then
                    myReplyAction = "Allow"
                ElseIf System.IO.File.Exists(My.Application.Info.DirectoryPath + "\" + "ReplyToAllMonitor.dll") And CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), "ElnetoSoftware", "ReplyToAllMonitor", "False")) Then
                    ' As on the explorer path, the save gives the reply an EntryID, the subject
                    ' ends unchanged, and the monitor's answer sets the action.
                    With myResponse
                        .Save()
                        .Subject = (.Subject + " ")
                        Dim mySubject As String = .Subject
                        .Subject = mySubject.Substring(0, mySubject.Length - 1)
                        myReplyAction = m_engine.YSSendMessageToModule("ReplyToAllMonitor", "ReplyToAllOccurring: " + .EntryID)
                        WriteToLog("ReplywithAttachmentsFromInspector", "RTAM Response: " + myReplyAction)
                    End With
                Else
                    Dim result As MsgBoxResult = MsgBox("Are you sure you want to reply to everyone?", MsgBoxStyle.YesNo, m_friendlyName)
                    If result = MsgBoxResult.Yes Then
                        myReplyAction = "Allow"
                    End If
                End If
            Else
                myReplyAction = "Allow"
            End If

            ' The same rule as the explorer path: "Allow" or "error" shows the reply, and any
            ' other value deletes it.
            If myReplyAction = "Allow" Or myReplyAction = "error" Then
                'debugging
                myResponseBody = myResponse.Body
                WriteToLog("ReplyWithAttachmentsFromInspector", "Display Email")
                myResponse.Display()
            Else
                WriteToLog("ReplyWithAttachmentsFromInspector", "Delete Email")
                myResponse.Delete()
            End If

        End If

        myResponse = Nothing
        olMailItem = Nothing

        ' Reached only without an error, so this assignment is what turns the initial False into
        ' success.
        ReplyWithAttachmentsFromInspector = True

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "ReplyWithAttachments.ReplyWithAttachmentsFromInspector")
    End Function

    ''' <summary>
    ''' Returns a Redemption mail for an Outlook item, or Nothing when the message class is excluded
    ''' by MyAllowedMessageClass. It tries a direct conversion first, then a lookup by EntryID, then
    ''' a subject search in Drafts.
    ''' </summary>
    Private Function FetchRDOMail(ByVal olItem As Object) As Redemption.RDOMail
        On Error GoTo ErrorHandler

        'Fetches an RDO item to work with given either an Outlook object
        'Note that if you are modifying and saving in Outlook, you need to refetch
        '   the RDO object before working with it.
        Dim isSigned As Boolean
        Dim lineNumber As Integer
        Dim olApp As Application
        Dim olVersion As String
        Dim myRDOItem As Redemption.RDOMail
        Dim myRDOEncryptedMessage As Redemption.RDOEncryptedMessage
        Dim myMessageId As String
        Dim useRedemption As Boolean


        lineNumber = 2

        ' Setting the result to Nothing first means that an early Exit Function or an error
        ' returns Nothing.
        FetchRDOMail = Nothing
        myRDOItem = Nothing

        lineNumber = 4
        WriteToLog("ProcessItem", "Entering with subject '" + olItem.Subject + "' and type '" + TypeName(olItem) + "'")
        WriteToLog("ProcessItem", "olMailItem.Saved: " + CStr(olItem.Saved))
        WriteToLog("ProcessItem", "olMailItem.Sent: " + CStr(olItem.Sent))
        WriteToLog("ProcessItem", "olMailItem.Submitted: " + CStr(olItem.Submitted))
        WriteToLog("ProcessItem", "olMailItem.Attachments: " + CStr(olItem.Attachments.Count))

        lineNumber = 6
        ' Items whose class appears in the FormsList setting skip all of the steps below, so the
        ' result is Nothing.
        If MyAllowedMessageClass(olItem.MessageClass) = True Then

            lineNumber = 8
            useRedemption = True

            olApp = m_engine.olApp
            olVersion = olApp.Version
            ' On version strings that start with "15", meeting items are never saved before
            ' conversion.
            If olVersion.StartsWith("15") Then
                'Outlook 2013
                If CYSUtil.OutlookTypeName(olItem) = "MeetingItem" Then
                    useRedemption = False
                    WriteToLog("ProcessItem", "Save declined for " + CYSUtil.OutlookTypeName(olItem) + " with subject '" + olItem.Subject + "'")
                End If
            End If

            ' An item with no pending changes is not saved again.
            If olItem.Saved Then
                useRedemption = False
            End If

            lineNumber = 10
            ' From here to the On Error GoTo below, failures don't jump to the handler. Each step
            ' continues, and the Nothing checks decide the outcome instead.
            On Error Resume Next
            If useRedemption Then
                olItem.Save()
                WriteToLog("ProcessItem", "Calling Save on " + CYSUtil.OutlookTypeName(olItem) + " with subject '" + olItem.Subject + "'")
            End If

            lineNumber = 500
            isSigned = IsItSignedOrEncrypted(olItem)

            ' The isSigned flag is passed to the conversion, and signed or encrypted items are
            ' then replaced with their decrypted message.
            myRDOItem = m_rdoSession.GetRDOObjectFromOutlookObject(olItem, isSigned)
            If isSigned Then
                lineNumber = 502
                myRDOEncryptedMessage = myRDOItem
                myRDOItem = Nothing

                lineNumber = 504
                myRDOItem = myRDOEncryptedMessage.GetDecryptedMessage
            End If

            lineNumber = 20
            WriteToLog("YSButtonAction", "Number of RDO attachments: " + CStr(myRDOItem.Attachments.Count))
            WriteToLog("YSButtonAction", "Number of Outlook attachments: " + CStr(olItem.Attachments.Count))
            ' A mismatch in attachment counts drops the converted item so that it is fetched again
            ' from the store. For example, 3 Outlook attachments against 2 RDO attachments
            ' triggers the refetch.
            If olItem.Attachments.Count <> myRDOItem.Attachments.Count Then
                'Grab a new one
                myRDOItem = Nothing
            End If

            lineNumber = 22

            If myRDOItem Is Nothing Then
                ' The second attempt looks the message up by its Outlook EntryID in the shared
                ' session.
                myMessageId = olItem.EntryID
                myRDOItem = m_rdoSession.GetMessageFromID(myMessageId)

                If myRDOItem Is Nothing Then
                    lineNumber = 24
                    ' As a last resort, the first Drafts item, searching from the end, whose
                    ' subject equals the Outlook item's subject is used.
                    myRDOItem = FindInDrafts(m_rdoSession, olItem.Subject)
                End If

                ' The error left from a failed lookup under Resume Next is cleared, so only the
                ' Nothing check below decides the outcome.
                Err.Clear()
                If myRDOItem Is Nothing Then
                    CYSUtil.YSUtil_MsgBox("Error occurred: Failed to obtain item.")
                    Exit Function
                End If

                WriteToLog("YSButtonAction", "Redo Number of RDO attachments: " + CStr(myRDOItem.Attachments.Count))
            End If

            On Error GoTo ErrorHandler

        End If

        FetchRDOMail = myRDOItem

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " + CStr(lineNumber), , "ReplyWithAttachments.FetchRDOMail")
    End Function

    ''' <summary>
    ''' Decides whether an item needs decryption. Four message classes, compared in lower case,
    ''' count as signed or encrypted. Otherwise a flag property read from the item decides, and only
    ''' its bit 2 matters.
    ''' </summary>
    Private Function IsItSignedOrEncrypted(ByVal olEmail As Object) As Boolean
        On Error GoTo ErrorHandler

        Dim signedOrEncrypted As Boolean
        Dim messageClass As String = olEmail.MessageClass
        messageClass = messageClass.ToLower
        If messageClass = "ipm.note.smime.multipartsigned" Then
            'Email is already signed...simply read in and idiot proof
            signedOrEncrypted = True
        ElseIf messageClass = "ipm.note.secure.sign" Then
            'Encrypted and signed
            signedOrEncrypted = True
        ElseIf messageClass = "ipm.note.secure" Then
            'Encrypted but not signed
            signedOrEncrypted = True
        ElseIf messageClass = "ipm.note.smime" Then
            signedOrEncrypted = True
        Else
            signedOrEncrypted = False
        End If

        WriteToLog("SignedOrEncrypted", "MessageClass: " + messageClass + "; Signed: " + CStr(signedOrEncrypted))

        ' For Outlook mail and post items, the flag is read only when the message class alone did
        ' not already give True.
        If CYSUtil.OutlookTypeName(olEmail) = "MailItem" Or CYSUtil.OutlookTypeName(olEmail) = "PostItem" Then
            If signedOrEncrypted = False Then
                Dim oPropertyAccessor As PropertyAccessor
                oPropertyAccessor = olEmail.PropertyAccessor

                Dim originalValue As Long
                originalValue = oPropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6E010003")

                WriteToLog("IsItSigned", "Original flag value is: " + CStr(originalValue))

                ' Bit 1 is only logged, so an item with flag value 1 logs "Encrypted: True" and
                ' still returns False.
                If (originalValue And 1) Then
                    WriteToLog("IsItSigned", "Encrypted: True")
                End If

                ' Bit 2 sets the result. For example, flag value 3 logs encrypted and signed and
                ' returns True, while value 2 returns True as well.
                If (originalValue And 2) Then
                    WriteToLog("IsItSigned", "Signed: True")
                    signedOrEncrypted = True
                Else
                    WriteToLog("IsItSigned", "Signed: False")
                    signedOrEncrypted = False
                End If

                CYSUtil.YSUtil_DestroyComObject(oPropertyAccessor)
                oPropertyAccessor = Nothing
            End If
        ElseIf CYSUtil.OutlookTypeName(olEmail).StartsWith("RDO") Then
            Dim originalValue As Long
            originalValue = olEmail.Fields("http://schemas.microsoft.com/mapi/proptag/0x6E010003")

            WriteToLog("IsItSignedRDO", "Original flag value is: " + CStr(originalValue))

            If (originalValue And 1) Then
                WriteToLog("IsItSignedRDO", "Encrypted: True")
            End If

            If (originalValue And 2) Then
                WriteToLog("IsItSignedRDO", "Signed: True")
                signedOrEncrypted = True
            Else
                WriteToLog("IsItSignedRDO", "Signed: False")
                signedOrEncrypted = False
            End If
        End If

        Return signedOrEncrypted
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.IsItSignedOrEncrypted")
    End Function

    ''' <summary>
    ''' Returns False when the message class matches an entry in the FormsList setting, and True
    ''' otherwise. An empty setting, or an error after the first assignment, leaves True.
    ''' </summary>
    Private Function MyAllowedMessageClass(ByVal messageClassName As String) As Boolean
        On Error GoTo ErrorHandler

        MyAllowedMessageClass = True

        Dim myDontTouchMessageClasses As String
        Dim myMessageClassList As CKeywords
        Dim i As Integer
        Dim myPhrase As String

        Dim strippedMessageClassName As String

        'Make sure that we don't try to run macros on any email or cal items
        'that have predefined macros so that we override those macros or
        'end up with two macros running.
        myDontTouchMessageClasses = GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "FormsList", "")
        If myDontTouchMessageClasses <> "" Then
            myMessageClassList = New CKeywords

            ' Entries are split on "; " with a space, so a list such as "A;B" forms one entry.
            myMessageClassList.KeywordListDelimiter = "; "
            myMessageClassList.KeywordList = myDontTouchMessageClasses
            For i = 0 To myMessageClassList.PhraseCount - 1
                myPhrase = myMessageClassList.PhraseItem(i)
                WriteToLog("AllowedMessageClass", "Checking " + messageClassName + " vs " + myPhrase)
                ' Matching ignores case and compares the whole class name, so "IPM.Note.Foo"
                ' matches an entry "ipm.note.foo" but not "IPM.Note".
                If messageClassName.Equals(myPhrase, StringComparison.CurrentCultureIgnoreCase) Then
                    Return False
                ElseIf messageClassName.StartsWith("IPM.Note.") Then
                    strippedMessageClassName = messageClassName.Replace("IPM.Note.", "")

                    WriteToLog("AllowedMessageClass", "Checking " + strippedMessageClassName + " vs " + myPhrase)
                    If strippedMessageClassName.Equals(myPhrase, StringComparison.CurrentCultureIgnoreCase) Then
                        Return False
                    End If
                End If
            Next i
        End If

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.AllowedMessageClass")
    End Function

    ''' <summary>
    ''' Searches the default Drafts folder of the given session for a subject that equals the one
    ''' given. It returns the match, or Nothing if there is none or an error occurs.
    ''' </summary>
    Private Function FindInDrafts(ByRef myRDOSession As Redemption.RDOSession, ByRef subjectToLookFor As String) As Redemption.RDOMail
        On Error GoTo ErrorHandler

        '       Obsolete as we complete the RDO/Outlook script in one macro

        FindInDrafts = Nothing

        Dim myRDOFolder As Redemption.RDOFolder
        myRDOFolder = myRDOSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
        Dim myRDOItems As Redemption.RDOItems
        myRDOItems = myRDOFolder.Items
        Dim myRDOItem As Redemption.RDOMail = Nothing
        Dim foundIt As Boolean
        Dim itemCount As Integer
        Dim itemCounter As Integer

        itemCount = myRDOItems.Count
        ' The search walks from the last item to the first, so when several drafts share a
        ' subject, the one with the highest index wins.
        For itemCounter = itemCount To 1 Step -1
            myRDOItem = myRDOFolder.Items.Item(itemCounter)
            If myRDOItem.Subject = subjectToLookFor Then
                foundIt = True
                Exit For
            Else
                myRDOItem = Nothing
            End If
        Next itemCounter

        ' The result is assigned before the local reference is cleared. Clearing the local doesn't
        ' affect the returned object.
        If foundIt Then
            FindInDrafts = myRDOItem
        End If

        myRDOItem = Nothing

        myRDOItems = Nothing

        myRDOFolder = Nothing

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, MsgBoxResult.Ok, "ReplyWithAttachments.FindInDrafts")
        myRDOItem = Nothing
        myRDOItems = Nothing
        myRDOFolder = Nothing
    End Function

    ''' <summary>
    ''' Menu ids share the button ids, so menu item 1 acts exactly like the explorer Reply button.
    ''' </summary>
    Private Function IModuleAPI_YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer Implements IModuleAPI.YSMenuAction
        Call IModuleAPI_YSButtonAction(menuId, CancelDefault)
    End Function

    Private Function IModuleAPI_YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer Implements IModuleAPI.YSHotkeyAction

    End Function

    Private Function IModuleAPI_YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer Implements IModuleAPI.YSItemEvent
    End Function


    ''' <summary>
    ''' When the InitializeWanted setting is true, which is the default, and the licensed user name
    ''' equals one fixed value, UIEnabled is saved as "False" for this module. Other users leave the
    ''' settings untouched.
    ''' </summary>
    Private Sub EnsureSettings()
        'Purpose: To create some additional settings or initialize existing settings.

        On Error GoTo ErrorHandler

        Dim lineNumber As Integer

        lineNumber = 4

        ' The stored setting is converted with CBool, so a value that isn't a Boolean string goes
        ' to the handler.
        If CBool(GetSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, m_prefInitializeWanted, CStr(True))) Then
            If Me.User = "Contoso Legal Group" Then
                lineNumber = 6
                SaveSetting(CYSUtil.YSUtil_GetAppTitle(), m_section, "UIEnabled", "False")
            Else
                lineNumber = 8
            End If

        End If

        Exit Sub
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred at line " + CStr(lineNumber) + ".  Reason:" + Err.Description, , "ReplyWithAttachments.EnsureDefaultSettings")
    End Sub

    ''' <summary>
    ''' Gets the item open in an inspector and tries up to three times. The first try uses the given
    ''' inspector or, without one, the active inspector. The second try follows a DoEvents. The
    ''' third follows the active window. Resume Next means any failed step just leaves the result
    ''' Nothing.
    ''' </summary>
    Private Function FetchCurrentItem(Optional ByVal olInsp As Outlook.Inspector = Nothing) As Object
        On Error Resume Next

        'Default the response to no item
        FetchCurrentItem = Nothing

        'In some circumstances, we have seen GetCurrentItem (that uses ActiveInspector.CurrentItem fail.
        'This is a double-secret H-- call to see if the issue is that the Inspactive has not yet been set, so there is no ActiveInspector.
        'So instead, let's try going through the ActiveWindow and getting it from there
        Dim olApp As Application = Nothing
        Dim olActiveInsp As Outlook.Inspector
        Dim olMailItem As Outlook.MailItem = Nothing

        ' A given inspector takes priority over the application's active inspector.
        If olInsp IsNot Nothing Then
            olMailItem = olInsp.CurrentItem
        Else
            If m_engine IsNot Nothing Then
                olApp = m_engine.olApp
                If olApp IsNot Nothing Then
                    olActiveInsp = olApp.ActiveInspector
                    olMailItem = olActiveInsp.CurrentItem
                End If
            End If
        End If

        ' The result is typed as MailItem, so a non-mail current item fails the assignment. Under
        ' Resume Next the variable then stays Nothing and the retries run.
        If olMailItem Is Nothing Then
            WriteToLog("FetchCurrentItem", "Error: First fetch failed of ActiveInspector.CurrentItem.  Retrying...")
            ' Lets pending window messages be processed before the same inspector is asked again.
            System.Windows.Forms.Application.DoEvents()
            olMailItem = olInsp.CurrentItem
            If olMailItem Is Nothing Then
                WriteToLog("FetchCurrentItem", "Error: Second fetch failed...trying one more time")
                If olApp Is Nothing Then
                    olApp = m_engine.olApp
                End If
                ' The third try goes by the active window's type name. For an explorer it takes
                ' the first selected item, and for an inspector it takes that inspector's current
                ' item. Any other window leaves Nothing.
                Select Case TypeName(olApp.ActiveWindow)
                    Case "Explorer"
                        olMailItem = olApp.ActiveExplorer.Selection(1)
                        If olMailItem IsNot Nothing Then
                            WriteToLog("FetchCurrentItem", "Third fetch succeeded using Explorer")
                        Else
                            WriteToLog("FetchCurrentItem", "Error: Third fetch of Explorer item failed...exiting with Nothing")
                        End If
                    Case "Inspector"
                        olMailItem = olApp.ActiveInspector.CurrentItem
                        If olMailItem IsNot Nothing Then
                            WriteToLog("FetchCurrentItem", "Third fetch succeeded using ActiveInspector.CurrentItem")
                        Else
                            WriteToLog("FetchCurrentItem", "Error: Third fetch of ActiveInspector.CurrentItem failed...exiting with Nothing")
                        End If
                End Select
            Else
                WriteToLog("FetchCurrentItem", "Second fetch succeeded")
            End If
        End If
        ' The error is cleared after the result is set, so callers never see an error raised
        ' inside this method.
        FetchCurrentItem = olMailItem
        Err.Clear()

        Exit Function
ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "ReplyWithAttachments.FetchCurrentItem")
    End Function

    ''' <summary>
    ''' Copies the attachments that CRealAttachments reports for the source into the target
    ''' Redemption mail. It returns True when every copy succeeds and False if any step raises.
    ''' </summary>
    Private Function AttachmentsCopy(ByVal myFromEmail As Redemption.RDOMail, ByVal myToEmail As Redemption.RDOMail) As Boolean
        On Error GoTo ErrorHandler

        'Purpose: Utility function to move attachments from one email to another.

        AttachmentsCopy = False

        Dim i As Integer
        Dim ACount As Integer
        Dim myAttachment As Redemption.RDOAttachment
        Dim myRDOAttachments As CRealAttachments

        myRDOAttachments = New CRealAttachments
        myRDOAttachments.RDOSession = m_rdoSession
        myRDOAttachments.olApp = m_engine.olApp

        ' Item takes only an index, so it relies on the source passed to Count just before it.
        ' Count must run first.
        ACount = myRDOAttachments.Count(myFromEmail)

        ' Indexes run from 0 to Count - 1. A count of zero skips the loop, and the method still
        ' returns True.
        For i = 0 To ACount - 1 Step +1
            myAttachment = myRDOAttachments.Item(i)
            myToEmail.Attachments.Add(myAttachment)
            WriteToLog("AttachmentsCopy", "Found Attachment " + myAttachment.DisplayName)
            myAttachment = Nothing
        Next i

        myRDOAttachments = Nothing

        Return True

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "ReplyWithAttachments.AttachmentsCopy")
    End Function

    ''' <summary>
    ''' Copies the source mail's attachments into the Outlook reply. Each attachment is saved to a
    ''' temporary file, renamed to its own file name and attached from that path. The method returns
    ''' True after the last one and False if any step raises.
    ''' </summary>
    Private Function AttachmentsCopyOlMailItem(ByVal myFromEmail As Outlook.MailItem, ByRef myToEmail As Outlook.MailItem) As Boolean
        On Error GoTo ErrorHandler

        'Purpose: Utility function to move attachments from one email to another.

        AttachmentsCopyOlMailItem = False

        Dim i As Integer
        Dim ACount As Integer
        Dim myAttachment As Outlook.Attachment
        Dim myRDOAttachments As CRealAttachments
        Dim myAttachmentFileName As String
        Dim myDirectoryPath As String
        Dim myAttachmentPath As String

        ' The helper needs both the Redemption session and the Outlook application before Count is
        ' called.
        myRDOAttachments = New CRealAttachments
        myRDOAttachments.RDOSession = m_rdoSession
        myRDOAttachments.olApp = m_engine.olApp

        ACount = myRDOAttachments.Count(myFromEmail)

        For i = 0 To ACount - 1 Step +1
            myAttachment = myRDOAttachments.OutlookAttachment(i)

            ' A new temporary file is taken for each attachment, so that its directory can hold
            ' the renamed copy.
            myAttachmentFileName = CYSUtil.YSUtil_GetTempFileName("TEMP")

            myAttachment.SaveAsFile(myAttachmentFileName)

            ' The renamed file stays in the temporary file's directory. For example, a temporary
            ' file in C:\Temp combined with an attachment named report.pdf gives
            ' C:\Temp\report.pdf.
            myDirectoryPath = Path.GetDirectoryName(myAttachmentFileName)

            myAttachmentPath = myDirectoryPath + Path.DirectorySeparatorChar + Path.GetFileName(myAttachment.FileName)

            ' RenameFile raises if the target name already exists, so any leftover file with the
            ' attachment's name is removed first.
            If File.Exists(myAttachmentPath) Then
                File.Delete(myAttachmentPath)
            End If

            ' The file is renamed so that the attachment added to the reply keeps the original
            ' file name rather than the temporary one.
            My.Computer.FileSystem.RenameFile(myAttachmentFileName, Path.GetFileName(myAttachment.FileName))

            ' Adding from a path makes Outlook attach the file's contents under that file name.
            myToEmail.Attachments.Add(myAttachmentPath)
            WriteToLog("AttachmentsCopy", "Found Attachment " + myAttachment.DisplayName)

            ' The renamed copy is deleted after it is attached. A failure before this line leaves
            ' the file on disk.
            If File.Exists(myAttachmentPath) Then _
                File.Delete(myAttachmentPath)

            myAttachment = Nothing
        Next i

        myRDOAttachments = Nothing

        ' Reached only when every attachment copies. The handler leaves the initial False.
        Return True

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " + Err.Description, , "ReplyWithAttachments.AttachmentsCopyOlMailItem")
    End Function

End Class
