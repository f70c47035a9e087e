Namespace ToolsFun
    ''' <summary>Messages for the user: an alert in the browser on the response being built.</summary>
    Public Class WebMsgFun

        Private Const cKey As String = "ToolsFun.WebMsgFun"

        ''' <summary>Shows parMsg with alert(). On a page the script goes into the form as a startup script;
        ''' when the page does not render (Response.End after the message), it is written to the response
        ''' when the page unloads; without a page it is written at once.</summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim objCtx As HttpContext = HttpContext.Current
            If objCtx Is Nothing Then Exit Sub
            Dim strScript As String = "<script type=""text/javascript"">alert(" & HttpUtility.JavaScriptStringEncode(parMsg & "", True) & ");</script>"
            Dim objPage As Page = TryCast(objCtx.Handler, Page)
            If objPage Is Nothing Then
                objCtx.Response.Write(strScript)
                Exit Sub
            End If
            Dim objMsgs As List(Of String) = TryCast(objCtx.Items(cKey), List(Of String))
            If objMsgs Is Nothing Then
                objMsgs = New List(Of String)
                objCtx.Items(cKey) = objMsgs
                Dim intShown As Integer = 0
                ' after PreRender: the messages so far go to the end of the form
                AddHandler objPage.PreRenderComplete,
                    Sub(sender As Object, e As EventArgs)
                        objPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), cKey, String.Concat(objMsgs), False)
                        intShown = objMsgs.Count
                    End Sub
                ' the page did not render (Response.End) or a message came later: write the rest
                AddHandler objPage.Unload,
                    Sub(sender As Object, e As EventArgs)
                        If objMsgs.Count > intShown Then
                            objCtx.Response.Write(String.Concat(objMsgs.Skip(intShown)))
                            intShown = objMsgs.Count
                        End If
                    End Sub
            End If
            objMsgs.Add(strScript)
        End Sub

    End Class
End Namespace
