Namespace ToolsFun
    ''' <summary>Drop-down lists filled from DataTables: value = column 0, text = column 1 (or the value
    ''' when the table has one column).</summary>
    Public Module WebDDListFun

        ''' <summary>Refills parDDL from parDT (Nothing gives an empty list). The value selected before stays
        ''' selected when the new list has it (an edit keeps the record's values).
        ''' parFirstText: a first item (e.g. "......") with value parFirstValue (Nothing = "").
        ''' parShowCode: the text shows the code before the name ("A0001 王小明", as the staff check reads it).
        ''' parKeepOld: a selected value that the new list lacks (a record's stopped department or old plan) stays
        ''' as an item with its text, selected.</summary>
        Public Sub SetItems(ByVal parDDL As DropDownList, ByVal parDT As DataTable, Optional ByVal parFirstText As String = Nothing, Optional ByVal parFirstValue As String = Nothing, Optional ByVal parShowCode As Boolean = False, Optional ByVal parKeepOld As Boolean = False)
            If parDDL Is Nothing Then Exit Sub
            Dim objOld As ListItem = Nothing
            If parDDL.Items.Count > 0 Then objOld = New ListItem(parDDL.SelectedItem.Text, parDDL.SelectedItem.Value)
            parDDL.ClearSelection()
            parDDL.Items.Clear()
            If parFirstText IsNot Nothing Then parDDL.Items.Add(New ListItem(parFirstText, If(parFirstValue, "")))
            If parDT IsNot Nothing AndAlso parDT.Columns.Count > 0 Then
                Dim intText As Integer = If(parDT.Columns.Count > 1, 1, 0)
                For Each objRow As DataRow In parDT.Rows
                    Dim strValue As String = objRow(0) & ""
                    Dim strText As String = objRow(intText) & ""
                    If parShowCode AndAlso intText > 0 Then strText = strValue & " " & strText
                    parDDL.Items.Add(New ListItem(strText, strValue))
                Next
            End If
            If objOld Is Nothing Then Exit Sub
            Dim objNew As ListItem = parDDL.Items.FindByValue(objOld.Value)
            If objNew Is Nothing AndAlso parKeepOld AndAlso objOld.Value <> "" Then
                objNew = objOld
                parDDL.Items.Add(objNew)
            End If
            If objNew IsNot Nothing Then objNew.Selected = True
        End Sub

        ''' <summary>Index of the item whose value is parValue, -1 when there is none.
        ''' parIgnoreCase: compare without regard to case and surrounding blanks.</summary>
        Public Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As Object, Optional ByVal parIgnoreCase As Boolean = False) As Integer
            If parItems Is Nothing Then Return -1
            Dim strValue As String = Convert.ToString(parValue)
            If parIgnoreCase Then strValue = strValue.Trim()
            For intI As Integer = 0 To parItems.Count - 1
                If parIgnoreCase Then
                    If String.Equals(parItems(intI).Value.Trim(), strValue, StringComparison.OrdinalIgnoreCase) Then Return intI
                ElseIf parItems(intI).Value = strValue Then
                    Return intI
                End If
            Next
            Return -1
        End Function

    End Module
End Namespace
