Namespace MyWebTools
    ''' <summary>Messages for the user; the same alert as ToolsFun.WebMsgFun.</summary>
    Public Class WebMsgBox
        Public Shared Sub Show(ByVal parMsg As String)
            ToolsFun.WebMsgFun.Show(parMsg)
        End Sub
    End Class
End Namespace
