' Stand-in for ElnetoShared, the helpers that the suite's modules share: settings title, prompts,
' temporary files, the log, keyword lists and an item's attachments. Only what src/ calls.
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace ElnetoShared

    Public Module CYSUtil
        ' The suite's log file; each line holds the time, the source and the message.
        Public ReadOnly Property LogFileName As String = Path.Combine(Path.GetTempPath(), YSUtil_GetAppTitle() + ".log")

        Public Sub WriteToLog(ByVal source As String, ByVal message As String)
            File.AppendAllText(LogFileName, Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + source + ": " + message + Environment.NewLine)
        End Sub

        ' The title under which the suite keeps its settings.
        Public Function YSUtil_GetAppTitle() As String
            Return "ElnetoSuite"
        End Function

        Public Function YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "") As MsgBoxResult
            WriteToLog(title, prompt)
            Return MsgBox(prompt, buttons, title)
        End Function

        ' Creates a new empty file in the temp folder, named from the prefix, and gives its path.
        Public Function YSUtil_GetTempFileName(ByVal prefix As String) As String
            YSUtil_GetTempFileName = Path.Combine(Path.GetTempPath(), prefix + Guid.NewGuid().ToString("N") + ".tmp")
            File.Create(YSUtil_GetTempFileName).Dispose()
        End Function

        Public Function OutlookTypeName(ByVal item As Object) As String
            Return TypeName(item)
        End Function

        Public Sub YSUtil_DestroyComObject(ByRef item As Object)
            item = Nothing
        End Sub

        ' The user named on the suite's volume licence. No such licence exists on these machines.
        Public Function YSUtil_GetUserNameFromVolumeLicenses() As String
            Return ""
        End Function
    End Module

    ' A list of phrases kept as one text, split at the delimiter.
    Public Class CKeywords
        Private m_phrases As String() = {}

        Public Property KeywordListDelimiter As String = ","

        Public WriteOnly Property KeywordList As String
            Set(ByVal value As String)
                m_phrases = value.Split({KeywordListDelimiter}, StringSplitOptions.RemoveEmptyEntries)
            End Set
        End Property

        Public ReadOnly Property PhraseCount As Integer
            Get
                Return m_phrases.Length
            End Get
        End Property

        Public Function PhraseItem(ByVal index As Integer) As String
            Return m_phrases(index)
        End Function
    End Class

    ' An item's attachments, counted from 0; the RDO session may be Nothing.
    Public Class CRealAttachments
        Private m_attachments As Outlook.Attachments

        Public Property RDOSession As Redemption.RDOSession
        Public Property olApp As Outlook.Application

        Public Function Count(ByVal item As Object) As Integer
            If TypeOf item Is Redemption.RDOMail Then item = CType(item, Redemption.RDOMail).OutlookItem
            m_attachments = item.Attachments
            Return m_attachments.Count
        End Function

        Public Function OutlookAttachment(ByVal index As Integer) As Outlook.Attachment
            Return m_attachments(index + 1)
        End Function

        Public Function Item(ByVal index As Integer) As Redemption.RDOAttachment
            Return New Redemption.RDOAttachment(OutlookAttachment(index))
        End Function
    End Class

End Namespace
