Imports System.Data.SqlClient

Namespace MyClassLibrary
    ''' <summary>The current menu entry's mode string ("mod=2&amp;AcmKidNum=...&amp;chkPower=1") and list helpers
    ''' of the budget-line panel.</summary>
    Public Class GetMenuMnuMode

        ''' <summary>The value of parKey (case-insensitive) in the mnuMode of the menu entry the request was
        ''' opened with (?MenuID=); "" when the entry or the key is missing.</summary>
        Public Shared Function GetMenuModeKeyVal(ByVal parKey As String) As String
            Dim objCtx As HttpContext = HttpContext.Current
            If objCtx Is Nothing Then Return ""
            Dim strMenuID As String = objCtx.Request.QueryString("MenuID") & ""
            If strMenuID = "" Then Return ""
            Dim strValue As String = ""
            For Each strPair As String In Split(DB.SystemData.DAT.SysDataDT.GetMenuModeDT(strMenuID)("mnuMode") & "", "&")
                Dim intEq As Integer = strPair.IndexOf("="c)
                If intEq > 0 AndAlso String.Equals(strPair.Substring(0, intEq).Trim(), parKey, StringComparison.OrdinalIgnoreCase) Then
                    strValue = strPair.Substring(intEq + 1)
                End If
            Next
            Return strValue
        End Function

        ''' <summary>Selects the item with value parValue, adding it (text parText, or the value when Nothing)
        ''' when the list no longer offers it, so a line's stored value still shows.</summary>
        Public Shared Sub SetItem(ByVal parItems As ListItemCollection, ByVal parValue As String, ByVal parText As String)
            MyWebTools.DDLTools.SetDDLVal(parItems, parValue, If(parText, parValue))
        End Sub

        ''' <summary>Outlay codes reserved for a kind of application (table codActKidOutlayCode).</summary>
        Public Class codActKidOutlayCode
            ''' <summary>How many outlay codes are reserved for kind parKidNum in outlay year parOutlayYear.</summary>
            Public Shared Function SelectCount(ByVal parKidNum As String, ByVal parOutlayYear As Integer) As Integer
                Dim objParams As New ToolsFun.DbClass.ParameterCollection
                objParams.Add(New SqlParameter("@acmKidNum", parKidNum & ""))
                objParams.Add(New SqlParameter("@acvOutlayYear", parOutlayYear))
                Return CInt(ToolsFun.MsDbFun.GetDbVal("SELECT COUNT(*) FROM codActKidOutlayCode WHERE acmKidNum = @acmKidNum AND acvOutlayYear = @acvOutlayYear", objParams))
            End Function
        End Class

        ''' <summary>Plan categories (table codPlanCategory), the choices of a budget line's plan category.</summary>
        Public Class codPlanCategory
            ''' <summary>Code and name of every plan category, in code order.</summary>
            Public Shared Function GetSelectData() As DataTable
                Return ToolsFun.MsDbFun.GetDbTable("SELECT plnCateCode, plnCateName FROM codPlanCategory ORDER BY plnCateCode")
            End Function
        End Class

    End Class
End Namespace
