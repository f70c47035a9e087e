Imports System.Data.SqlClient
Imports System.IO

Namespace Sys.FileUploadManager
    ''' <summary>Who stores the attachments.</summary>
    Public Class FileUploadManagerData
        ''' <summary>
        ''' Save writes these as the row's createUserName and createUserNo; when no data object is
        ''' passed, it writes "" and 0 instead.
        ''' </summary>
        Public CreateUserName As String
        Public CreateUserNo As Integer
    End Class
End Namespace

Namespace Sys.FileUploadManager.ServerControl

    ''' <summary>Attachment upload box of one attachment set (Key). Files posted with any postback are kept
    ''' (in view state) until FileUploadManagerX.Save stores them in sysAttachFile.</summary>
    Public Class FileUploadManager
        Inherits WebControl

        ''' <summary>
        ''' The key is kept in view state, so it survives postbacks. It stays "" until Start,
        ''' LoadKey or the Key getter of FileUploadManagerX sets it.
        ''' </summary>
        Protected Property FileKey As String
            Get
                Return ViewState("Key") & ""
            End Get
            Set(ByVal value As String)
                ViewState("Key") = value
            End Set
        End Property

        ''' <summary>Files received but not yet saved: Pair(file name, content as base64).</summary>
        Protected Property Pending As ArrayList
            Get
                ' When nothing is stored, a new empty list is returned but not stored. Items added
                ' to it are lost unless the list is assigned back through the setter.
                Dim objList As ArrayList = TryCast(ViewState("Pending"), ArrayList)
                Return If(objList, New ArrayList)
            End Get
            Set(ByVal value As ArrayList)
                ViewState("Pending") = value
            End Set
        End Property

        ''' <summary>Starts a new, empty attachment set.</summary>
        Public Overridable Sub Start()
            ' A new Guid in "N" format gives a 32-hex-digit key with no dashes, which is unique
            ' for each new set.
            FileKey = Guid.NewGuid().ToString("N")
            Pending = New ArrayList
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ' A first request cannot carry posted files, so files are only collected on postbacks.
            If Page Is Nothing OrElse Not Page.IsPostBack Then Exit Sub
            Dim objFiles As HttpFileCollection = Page.Request.Files
            Dim objList As ArrayList = Pending
            For intI As Integer = 0 To objFiles.Count - 1
                Dim objFile As HttpPostedFile = objFiles(intI)
                ' The file input is named by UniqueID in RenderContents, and "multiple" lets one
                ' input post several files under that same key. The loop therefore goes by index
                ' rather than by key, and skips inputs left empty.
                If objFiles.AllKeys(intI) = UniqueID AndAlso objFile.FileName <> "" Then
                    Dim objContent As New MemoryStream
                    objFile.InputStream.CopyTo(objContent)
                    ' Backslashes are turned into slashes so that a full client path such as
                    ' "C:\docs\a.pdf" is reduced to "a.pdf". The content is base64 text so that it
                    ' can live in view state, which makes view state roughly a third larger than
                    ' the file.
                    objList.Add(New Pair(Path.GetFileName(objFile.FileName.Replace("\"c, "/"c)), Convert.ToBase64String(objContent.ToArray())))
                End If
            Next
            ' Assigning the list back is what stores it, and this matters when the getter created
            ' a fresh list.
            Pending = objList
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' Without a multipart form the browser does not send file contents, so the box would
            ' receive nothing.
            If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "file")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_File")
            writer.AddAttribute("multiple", "multiple")
            If Not Enabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
            ' Files received but not yet stored are listed under the input, each name followed by
            ' a fixed suffix.
            For Each objFile As Pair In Pending
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                writer.WriteEncodedText(objFile.First & "（待存檔）")
                writer.RenderEndTag()
            Next
        End Sub

    End Class

    ''' <summary>The upload box of a record: its Key is stored with the record, and Save writes the files
    ''' received for it within the caller's transaction.</summary>
    Public Class FileUploadManagerX
        Inherits FileUploadManager

        ''' <summary>The attachment set's key (a new set is started when there is none yet).</summary>
        Public ReadOnly Property Key As String
            Get
                ' Reading Key has a side effect: it starts a set when none exists. Callers can
                ' therefore store a key with a new record before any file is saved.
                If FileKey = "" Then FileKey = Guid.NewGuid().ToString("N")
                Return FileKey
            End Get
        End Property

        ''' <summary>Continues the stored attachment set parKey.</summary>
        Public Sub LoadKey(ByVal parKey As String)
            ' Pending files are discarded, so files posted before switching sets do not land under
            ' the loaded key.
            FileKey = parKey
            Pending = New ArrayList
        End Sub

        ''' <summary>Stores the received files under Key, as parData's user, within parTrans.</summary>
        Public Sub Save(ByVal parData As FileUploadManagerData, ByVal parTrans As SqlTransaction)
            ' The key is read once, so every file of this call is stored under the same set.
            Dim strKey As String = Key
            For Each objFile As Pair In Pending
                Dim objParams As New ToolsFun.DbClass.ParameterCollection
                objParams.Add(New SqlParameter("@fileKey", strKey))
                objParams.Add(New SqlParameter("@fileName", CStr(objFile.First)))
                ' The size is the decoded byte count, while the content column receives the base64
                ' text itself.
                objParams.Add(New SqlParameter("@fileSize", Convert.FromBase64String(CStr(objFile.Second)).Length))
                objParams.Add(New SqlParameter("@fileContent", CStr(objFile.Second)))
                objParams.Add(New SqlParameter("@createUserName", If(parData Is Nothing, "", parData.CreateUserName & "")))
                objParams.Add(New SqlParameter("@createUserNo", If(parData Is Nothing, 0, parData.CreateUserNo)))
                ' Each insert runs on the caller's transaction, and the caller commits or rolls
                ' back. If an insert throws, the pending list below is not cleared and the files
                ' stay queued.
                ToolsFun.MsDbFun.GetDbExec("INSERT INTO sysAttachFile (fileKey, fileName, fileSize, fileContent, createUserName, createUserNo, createDate) " &
                                           "VALUES (@fileKey, @fileName, @fileSize, @fileContent, @createUserName, @createUserNo, GETDATE())", objParams, Nothing, parTrans)
            Next
            ' Clearing the list after the loop keeps a second Save in the same request from
            ' inserting the files again.
            Pending = New ArrayList
        End Sub

    End Class

    ''' <summary>The files stored for an attachment set (Key).</summary>
    Public Class FileUploadedList
        Inherits WebControl

        Public Property Key As String
            Get
                Return ViewState("Key") & ""
            End Get
            Set(ByVal value As String)
                ViewState("Key") = value
            End Set
        End Property

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            ' Without a key there is no set to show, so no query is run.
            If Key = "" Then Exit Sub
            Dim objParams As New ToolsFun.DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@fileKey", Key))
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable("SELECT fileName, fileSize, createUserName FROM sysAttachFile WHERE fileKey = @fileKey ORDER BY fileNo", objParams)
            For Each objRow As DataRow In objDT.Rows
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                ' Sizes are shown in whole KB rounded up: 1500 bytes gives 1.46, which shows as 2
                ' KB; 0 bytes shows as 0 KB.
                writer.WriteEncodedText(objRow("fileName") & " (" & Math.Ceiling(Val(objRow("fileSize") & "") / 1024) & " KB, " & objRow("createUserName") & ")")
                writer.RenderEndTag()
            Next
        End Sub

    End Class

End Namespace
