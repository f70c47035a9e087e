Namespace DB.LSBAct.DAT
    Public Module BasicData

        ''' <summary>Sends a request without a signed-in user (parUserName = Session("Default_UserName")
        ''' empty) to the start page, which signs in and fills the session; parMode is the pages' check
        ''' mode (1 or none): every mode needs a signed-in user.</summary>
        Public Sub CheckSession(ByVal parPage As Page, ByVal parUserName As Object, Optional ByVal parMode As Integer = 0)
            If (parUserName & "") = "" Then
                parPage.Response.Redirect("~/Default.aspx", True)
            End If
        End Sub

    End Module
End Namespace
