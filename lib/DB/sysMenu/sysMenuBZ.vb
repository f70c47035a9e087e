Namespace DB.sysMenu.DAT
    Public Class sysMenuBZ
        ''' <summary>請求參數 parKey：先看網址查詢字串；沒有而 parFromMenu 為 True 時，取目前選單項目（?MenuID=）mnuMode 中的 parKey=值。找不到傳回 ""。</summary>
        Public Shared Function Request(ByVal parKey As String, Optional ByVal parFromMenu As Boolean = False) As String
            Dim objCtx As HttpContext = HttpContext.Current
            ' Outside an HTTP request there is no context, so "" is returned.
            If objCtx Is Nothing Then Return ""
            ' Appending "" turns an absent key into "", so an absent key and an empty value are
            ' handled the same way.
            Dim strVal As String = objCtx.Request.QueryString(parKey) & ""
            If strVal <> "" OrElse Not parFromMenu Then Return strVal
            Return MyClassLibrary.GetMenuMnuMode.GetMenuModeKeyVal(parKey)
        End Function
    End Class
End Namespace
