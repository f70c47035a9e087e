Namespace Sys.BusinessLayer.Info
    ''' <summary>The signed-in session's values (keys set by the start page).</summary>
    Public Class SysSessions

        Private Shared Function Item(ByVal parKey As String) As Object
            If HttpContext.Current Is Nothing OrElse HttpContext.Current.Session Is Nothing Then Return Nothing
            Return HttpContext.Current.Session(parKey)
        End Function

        ''' <summary>Session Default_UserName: the user the pages act for.</summary>
        Public Shared ReadOnly Property default_UserName As String
            Get
                Return Item("Default_UserName") & ""
            End Get
        End Property

        ''' <summary>Session default_UserSysNo (sysBaseUser.usrSysNo).</summary>
        Public Shared ReadOnly Property default_UserSysNo As Integer
            Get
                Return ToolsFun.StrFun.atoi(Item("default_UserSysNo"))
            End Get
        End Property

        ''' <summary>Session Default_Year: the working year, ROC.</summary>
        Public Shared ReadOnly Property default_Year As Integer
            Get
                Return ToolsFun.StrFun.atoi(Item("Default_Year"))
            End Get
        End Property

        ''' <summary>Session Login_UserName: the user who signed in.</summary>
        Public Shared ReadOnly Property UserName As String
            Get
                Return Item("Login_UserName") & ""
            End Get
        End Property

        ''' <summary>Session default_UserSysNo: the signed-in user's number (the start page keeps one).</summary>
        Public Shared ReadOnly Property UserSysNo As Integer
            Get
                Return default_UserSysNo
            End Get
        End Property

    End Class
End Namespace
