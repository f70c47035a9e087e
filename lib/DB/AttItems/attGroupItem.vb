Imports DB.DbHelp

Namespace DB.AttItems.DAT
    ''' <summary>
    ''' Looks up the attachment group for a menu by reading the attGroupItem table directly.
    ''' </summary>
    Public Class attGroupItem
        ''' <summary>選單名稱 parMenuName 對應的附件群組代碼；沒有時 ""（頁面便不載入附件面板）。</summary>
        Public Shared Function GetAttItemForMenuVal(ByVal parMenuName As String) As String
            ' MIN picks a single code when several rows share the menu name, and gives NULL when
            ' none match; the trailing & "" turns that into "".
            Return ToolsFun.MsDbFun.GetDbVal("Select Min(atkCode) From attGroupItem Where mnuName=@name", Prms("@name", parMenuName & "")) & ""
        End Function
    End Class
End Namespace
