Namespace MyWebTools
    ''' <summary>Drop-down lists: filling from a DataTable and choosing a value.</summary>
    Public Class DDLTools

        ''' <summary>As ToolsFun.WebDDListFun.SetItems.</summary>
        Public Shared Sub BindData(ByVal parDDL As DropDownList, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing, Optional ByVal parShowCode As Boolean = False, Optional ByVal parKeepOld As Boolean = False)
            ToolsFun.WebDDListFun.SetItems(parDDL, parDT, parFirstText, parFirstValue, parShowCode, parKeepOld)
        End Sub

        Public Shared Sub SetDDLVal(ByVal parDDL As DropDownList, ByVal parValue As String)
            If parDDL IsNot Nothing Then SetDDLVal(parDDL.Items, parValue)
        End Sub

        ''' <summary>Selects the item with value parValue. When the list lacks it and parText is given, an item
        ''' (parText, parValue) is inserted at parIndex (-1 = at the end) and selected, so a stored value
        ''' that is no longer offered still shows.</summary>
        Public Shared Sub SetDDLVal(ByVal parItems As ListItemCollection, ByVal parValue As String, Optional ByVal parText As String = Nothing, Optional ByVal parIndex As Integer = -1)
            If parItems Is Nothing Then Exit Sub
            Dim objItem As ListItem = parItems.FindByValue(parValue & "")
            If objItem Is Nothing Then
                If parText Is Nothing OrElse parValue & "" = "" Then Exit Sub
                objItem = New ListItem(parText, parValue)
                If parIndex < 0 OrElse parIndex > parItems.Count Then parItems.Add(objItem) Else parItems.Insert(parIndex, objItem)
            End If
            For Each objOther As ListItem In parItems
                objOther.Selected = False
            Next
            objItem.Selected = True
        End Sub

    End Class
End Namespace
