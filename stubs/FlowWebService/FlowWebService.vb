' Stand-in for UI.FlowWebService.Web.FlowWebService, the client of the approval system ("BPM"),
' another server that this program sends applications to. It replaces that server with a plain
' class that answers from its own files, named in web.config appSettings:
'   FlowWebServiceData   its accounts and forms (lines "user<TAB>login user no<TAB>account<TAB>display name"
'                        and "form<TAB>form name"; '#' starts a comment)
'   FlowWebServicePosts  the documents posted so far, one tab-separated line each
'                        (flow no, time, account, form name, document no, subject)
' Relative paths are taken from the application root.

Imports System.IO

Namespace UI.FlowWebService.Web

    Public Class FlowWebService

        Private Shared ReadOnly objLock As New Object

        Private Shared Function SettingPath(ByVal parKey As String) As String
            Dim strPath As String = ConfigurationManager.AppSettings(parKey)
            If String.IsNullOrEmpty(strPath) Then Throw New ConfigurationErrorsException("appSettings " & parKey & " is missing.")
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strPath))
        End Function

        ''' <summary>The data file's lines of one kind, split at tabs, without the kind.</summary>
        Private Shared Function ReadData(ByVal parKind As String) As List(Of String())
            Dim objRows As New List(Of String())
            For Each strLine As String In File.ReadAllLines(SettingPath("FlowWebServiceData"), Encoding.UTF8)
                Dim strParts() As String = strLine.Split(ControlChars.Tab)
                If strParts.Length > 1 AndAlso strParts(0) = parKind Then objRows.Add(strParts.Skip(1).ToArray())
            Next
            Return objRows
        End Function

        ''' <summary>The accounts that the login user may submit as (columns DisplayName, Account).</summary>
        Public Function GetBPMUsersData(ByVal parLoginUserNo As String) As DataTable
            Dim objDT As New DataTable("BPMUsers")
            objDT.Columns.Add("DisplayName", GetType(String))
            objDT.Columns.Add("Account", GetType(String))
            For Each strUser() As String In ReadData("user")
                If strUser.Length >= 3 AndAlso strUser(0) = (parLoginUserNo & "") Then objDT.Rows.Add(strUser(2), strUser(1))
            Next
            Return objDT
        End Function

        ''' <summary>Sends document parDocNo into the approval flow of form parFormName as parAccount.
        ''' Returns {flow no, document no, message}; the flow no is "-1" when the account or the form is
        ''' empty or unknown, or the document was posted before.</summary>
        Public Function Post(ByVal parAccount As String, ByVal parAgent As String, ByVal parFormName As String, ByVal parDocNo As String, ByVal parSubject As String) As String()
            parAccount = parAccount & "" : parFormName = parFormName & "" : parDocNo = parDocNo & ""
            If parAccount = "" OrElse Not ReadData("user").Exists(Function(u) u.Length >= 2 AndAlso String.Equals(u(1), parAccount, StringComparison.OrdinalIgnoreCase)) Then
                Return New String() {"-1", parDocNo, "unknown account: " & parAccount}
            End If
            If parFormName = "" OrElse Not ReadData("form").Exists(Function(f) f(0) = parFormName) Then
                Return New String() {"-1", parDocNo, "unknown form: " & parFormName}
            End If
            SyncLock objLock
                Dim strPosts As String = SettingPath("FlowWebServicePosts")
                Dim strLines() As String = If(File.Exists(strPosts), File.ReadAllLines(strPosts, Encoding.UTF8), New String() {})
                Dim strOld As String = strLines.FirstOrDefault(Function(l) l.Split(ControlChars.Tab)(4) = parDocNo)
                If strOld IsNot Nothing Then
                    Return New String() {"-1", parDocNo, "already posted as flow " & strOld.Split(ControlChars.Tab)(0)}
                End If
                Dim strFlowNo As String = (strLines.Length + 1).ToString()
                File.AppendAllText(strPosts, String.Join(ControlChars.Tab, {strFlowNo, Now.ToString("yyyy/MM/dd HH:mm:ss"), parAccount, parFormName, parDocNo, Regex.Replace(parSubject & "", "[\t\r\n]", " ")}) & vbLf, Encoding.UTF8)
                Return New String() {strFlowNo, parDocNo, parFormName & " " & parDocNo & " posted by " & parAccount}
            End SyncLock
        End Function

    End Class

End Namespace
