Namespace MyWebTools
    ''' <summary>Controls looked up by ID (in a container, or on the current page) and their values.</summary>
    Public Module ObjCtrlTool

        ''' <summary>The control parID inside parParent (its naming container first, then any depth); Nothing if absent.</summary>
        Public Function FindCtrl(ByVal parParent As Control, ByVal parID As String) As Control
            If parParent Is Nothing OrElse String.IsNullOrEmpty(parID) Then Return Nothing
            Dim objCtrl As Control = parParent.FindControl(parID)
            If objCtrl IsNot Nothing Then Return objCtrl
            For Each objChild As Control In parParent.Controls
                objCtrl = FindCtrl(objChild, parID)
                If objCtrl IsNot Nothing Then Return objCtrl
            Next
            Return Nothing
        End Function

        Private Function FindOnPage(ByVal parID As String) As Control
            If HttpContext.Current Is Nothing Then Return Nothing
            Return FindCtrl(TryCast(HttpContext.Current.Handler, Page), parID)
        End Function

        ''' <summary>The value a control holds: Checked of a check box, SelectedValue of a list, Value of a
        ''' hidden field, else Text; Nothing when there is no control.</summary>
        Public Function GetCtrlVal(ByVal parCtrl As Control) As Object
            If parCtrl Is Nothing Then Return Nothing
            If TypeOf parCtrl Is CheckBox Then Return CType(parCtrl, CheckBox).Checked
            If TypeOf parCtrl Is HtmlInputCheckBox Then Return CType(parCtrl, HtmlInputCheckBox).Checked
            If TypeOf parCtrl Is ListControl Then Return CType(parCtrl, ListControl).SelectedValue
            If TypeOf parCtrl Is HiddenField Then Return CType(parCtrl, HiddenField).Value
            If TypeOf parCtrl Is HtmlInputControl Then Return CType(parCtrl, HtmlInputControl).Value
            If TypeOf parCtrl Is ITextControl Then Return CType(parCtrl, ITextControl).Text
            Return Nothing
        End Function

        Public Function GetCtrlVal(ByVal parParent As Control, ByVal parID As String) As Object
            Return GetCtrlVal(FindCtrl(parParent, parID))
        End Function

        ''' <summary>The value of control parID on the current page.</summary>
        Public Function GetCtrlVal(ByVal parID As String) As Object
            Return GetCtrlVal(FindOnPage(parID))
        End Function

        Public Function GetCtrlToolTip(ByVal parCtrl As WebControl) As String
            If parCtrl Is Nothing Then Return ""
            Return parCtrl.ToolTip
        End Function

        ''' <summary>Sets a control's value as GetCtrlVal reads it (a list selects the item with that value).</summary>
        Public Sub SetCtrlVal(ByVal parParent As Control, ByVal parID As String, ByVal parValue As Object)
            Dim objCtrl As Control = FindCtrl(parParent, parID)
            If objCtrl Is Nothing Then Exit Sub
            If TypeOf objCtrl Is CheckBox Then
                CType(objCtrl, CheckBox).Checked = CBool(parValue)
            ElseIf TypeOf objCtrl Is HtmlInputCheckBox Then
                CType(objCtrl, HtmlInputCheckBox).Checked = CBool(parValue)
            ElseIf TypeOf objCtrl Is ListControl Then
                Dim objList As ListControl = CType(objCtrl, ListControl)
                objList.ClearSelection()
                Dim objItem As ListItem = objList.Items.FindByValue(parValue & "")
                If objItem IsNot Nothing Then objItem.Selected = True
            ElseIf TypeOf objCtrl Is HiddenField Then
                CType(objCtrl, HiddenField).Value = parValue & ""
            ElseIf TypeOf objCtrl Is HtmlInputControl Then
                CType(objCtrl, HtmlInputControl).Value = parValue & ""
            ElseIf TypeOf objCtrl Is ITextControl Then
                CType(objCtrl, ITextControl).Text = parValue & ""
            End If
        End Sub

        Public Sub SetCtrlEnabled(ByVal parCtrl As Control, ByVal parEnabled As Boolean)
            If TypeOf parCtrl Is WebControl Then
                CType(parCtrl, WebControl).Enabled = parEnabled
            ElseIf TypeOf parCtrl Is HtmlControl Then
                CType(parCtrl, HtmlControl).Disabled = Not parEnabled
            End If
        End Sub

        Public Sub SetCtrlEnabled(ByVal parParent As Control, ByVal parID As String, ByVal parEnabled As Boolean)
            SetCtrlEnabled(FindCtrl(parParent, parID), parEnabled)
        End Sub

        ''' <summary>Enables or disables control parID on the current page.</summary>
        Public Sub SetCtrlEnabled(ByVal parID As String, ByVal parEnabled As Boolean)
            SetCtrlEnabled(FindOnPage(parID), parEnabled)
        End Sub

    End Module
End Namespace
