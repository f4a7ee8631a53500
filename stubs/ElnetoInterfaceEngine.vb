' Stand-in for ElnetoInterfaceEngine, the Outlook add-in engine that hosts the suite's modules:
' the module and engine interfaces, and CEngine, a plain engine over the Outlook stand-in that loads
' modules, tells them of new windows, records their buttons, presses them and routes messages.
Imports Microsoft.Office.Interop.Outlook

Namespace ElnetoInterfaceEngine

    Public Class EventSelectors
        Public Enum EventSelectorType
            ItemOpen
            ItemSend
        End Enum
    End Class

    Public Interface IModuleAPI
        ReadOnly Property [Key] As String
        ReadOnly Property RegistryName As String
        ReadOnly Property FriendlyName As String
        ReadOnly Property User As String
        ReadOnly Property Version As String
        Function YSStartup(ByRef engine As Object) As Integer
        Function YSShutdown() As Integer
        Function YSSendMessage(ByRef theMessage As String) As String
        Function YSExplorerOpen(ByVal explorer As Explorer) As Integer
        Function YSExplorerClose(ByVal explorer As Explorer) As Integer
        Function YSExplorerActivate(ByVal explorer As Explorer) As Integer
        Function YSExplorerDeactivate(ByVal explorer As Explorer) As Integer
        Function YSInspectorOpen(ByVal inspector As Inspector) As Integer
        Function YSInspectorClose(ByVal inspector As Inspector) As Integer
        Function YSInspectorActivate(ByVal inspector As Inspector) As Integer
        Function YSInspectorDeactivate(ByVal inspector As Inspector) As Integer
        Function YSButtonAction(ByRef buttonId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSMenuAction(ByRef menuId As Integer, ByRef CancelDefault As Boolean) As Integer
        Function YSHotkeyAction(ByRef theHotkey As HookLibrary.KeyStroke) As Integer
        Function YSItemEvent(ByRef EventSelector As EventSelectors.EventSelectorType, ByRef item As Object, ByRef Cancel As Boolean, ByRef folderEntryId As String, ByRef folderStoreId As String) As Integer
    End Interface

    Public Interface IEngineAPI
        ReadOnly Property olApp As Application
        Sub YSAddButtonExplorer(ByVal theModule As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, Optional ByVal beginGroup As Boolean = False, Optional ByVal explorer As Explorer = Nothing, Optional ByVal tag As String = "", Optional ByVal tooltip As String = "")
        Sub YSAddButtonInspector(ByVal theModule As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, Optional ByVal beginGroup As Boolean = False, Optional ByVal inspector As Inspector = Nothing, Optional ByVal tag As String = "", Optional ByVal tooltip As String = "")
        Function YSSendMessageToModule(ByVal moduleName As String, ByVal theMessage As String) As String
    End Interface

    ' A button that a module added to a window.
    Public Class CButton
        Public Owner As IModuleAPI
        Public Id As Integer
        Public Caption As String
        Public Tag As String
        Public Tooltip As String
        Public Window As Object
    End Class

    Public Class CEngine
        Implements IEngineAPI

        Private ReadOnly m_modules As New List(Of IModuleAPI)
        Private WithEvents m_explorers As Explorers
        Private WithEvents m_inspectors As Inspectors

        Public ReadOnly Property Buttons As New List(Of CButton)
        Public ReadOnly Property olApp As Application Implements IEngineAPI.olApp

        Public Sub New(ByVal outlook As Application)
            olApp = outlook
            m_explorers = outlook.Explorers
            m_inspectors = outlook.Inspectors
        End Sub

        ' Creates the module by its ProgId and starts it.
        Public Function LoadModule(ByVal progId As String) As IModuleAPI
            Dim loaded As IModuleAPI = CreateObject(progId)
            loaded.YSStartup(Me)
            m_modules.Add(loaded)
            Return loaded
        End Function

        Public Sub Shutdown()
            For Each loaded In m_modules
                loaded.YSShutdown()
            Next
            m_modules.Clear()
        End Sub

        Private Sub ExplorerOpened(ByVal explorer As Explorer) Handles m_explorers.NewExplorer
            For Each loaded In m_modules
                loaded.YSExplorerOpen(explorer)
            Next
        End Sub

        Private Sub InspectorOpened(ByVal inspector As Inspector) Handles m_inspectors.NewInspector
            For Each loaded In m_modules
                loaded.YSInspectorOpen(inspector)
            Next
        End Sub

        Public Sub YSAddButtonExplorer(ByVal theModule As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, Optional ByVal beginGroup As Boolean = False, Optional ByVal explorer As Explorer = Nothing, Optional ByVal tag As String = "", Optional ByVal tooltip As String = "") Implements IEngineAPI.YSAddButtonExplorer
            Buttons.Add(New CButton With {.Owner = theModule, .Id = buttonId, .Caption = caption, .Tag = tag, .Tooltip = tooltip, .Window = explorer})
        End Sub

        Public Sub YSAddButtonInspector(ByVal theModule As Object, ByVal buttonId As Integer, ByVal faceId As Integer, ByVal caption As String, Optional ByVal beginGroup As Boolean = False, Optional ByVal inspector As Inspector = Nothing, Optional ByVal tag As String = "", Optional ByVal tooltip As String = "") Implements IEngineAPI.YSAddButtonInspector
            Buttons.Add(New CButton With {.Owner = theModule, .Id = buttonId, .Caption = caption, .Tag = tag, .Tooltip = tooltip, .Window = inspector})
        End Sub

        ' Presses the button of that id that a module added last.
        Public Function PressButton(ByVal buttonId As Integer) As Integer
            Return Buttons.FindLast(Function(button) button.Id = buttonId).Owner.YSButtonAction(buttonId, False)
        End Function

        Public Function RunMenu(ByVal moduleName As String, ByVal menuId As Integer) As Integer
            Return FindModule(moduleName).YSMenuAction(menuId, False)
        End Function

        Public Overridable Function YSSendMessageToModule(ByVal moduleName As String, ByVal theMessage As String) As String Implements IEngineAPI.YSSendMessageToModule
            Dim target = FindModule(moduleName)
            If target Is Nothing Then Return "error"
            Return target.YSSendMessage(theMessage)
        End Function

        Private Function FindModule(ByVal moduleName As String) As IModuleAPI
            Return m_modules.Find(Function(loaded) loaded.RegistryName = moduleName)
        End Function
    End Class

End Namespace
