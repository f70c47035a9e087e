Imports DB.DbHelp

Namespace DB.SystemData.DAT
    Public Class SysDataDT
        ''' <summary>選單項目 parMenuID（sysMenu.PK_MnuNo）：PK_MnuNo、mnuMode、mnuAlias、mnuName；查無時為空的 SortedList（PK_MnuNo 讀出 Nothing）。</summary>
        Public Shared Function GetMenuModeDT(ByVal parMenuID As String, Optional ByVal par2 As Object = Nothing) As SortedList
            ' The case-insensitive comparer lets callers read "mnumode" as well as "mnuMode".
            Dim objSL As New SortedList(StringComparer.OrdinalIgnoreCase)
            ' Nothing, "" and other non-numeric ids return the empty list without running a query.
            ' Numeric text such as "3.6" passes this check, and CInt then rounds it to 4.
            If Not IsNumeric(parMenuID) Then Return objSL
            Dim objDT As DataTable = ToolsFun.MsDbFun.GetDbTable("Select PK_MnuNo, mnuMode, mnuAlias, mnuName From sysMenu Where PK_MnuNo=@id", Prms("@id", CInt(parMenuID)))
            If objDT.Rows.Count > 0 Then
                For Each objCol As DataColumn In objDT.Columns
                    ' NULL columns become "", so a key is left unset only when the id is unknown.
                    ' Values are stored as strings; for example, PK_MnuNo 7 is stored as "7".
                    objSL(objCol.ColumnName) = If(objDT.Rows(0)(objCol) Is DBNull.Value, "", objDT.Rows(0)(objCol).ToString())
                Next
            End If
            Return objSL
        End Function
    End Class
End Namespace
