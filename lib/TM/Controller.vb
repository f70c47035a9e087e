Imports System.Data.SqlClient

Namespace TM.Controller
    ''' <summary>A SQL statement built line by line: every assignment to SQL appends a line.</summary>
    Public Class SQLScript
        Private ReadOnly objText As New StringBuilder
        ''' <summary>What the statement is for (kept for messages).</summary>
        Public ReadOnly Description As String

        Public Sub New(ByVal parDescription As String)
            Description = parDescription
        End Sub

        Public Property SQL As String
            Get
                Return objText.ToString()
            End Get
            Set(ByVal value As String)
                objText.AppendLine(value)
            End Set
        End Property
    End Class

    ''' <summary>Named values of a SQLScript.</summary>
    Public Class DBParam
        Friend ReadOnly Params As New ToolsFun.DbClass.ParameterCollection

        Public Sub Add(ByVal parName As String, ByVal parValue As Object)
            Params.Add(New SqlParameter(parName, If(parValue, DBNull.Value)))
        End Sub
    End Class

    Public Class CtrlDB
        ''' <summary>Runs the script with its parameters on SqlDbConnStr; the rows it returns.</summary>
        Public Shared Function ExecQuery(ByVal parScript As SQLScript, ByVal parParam As DBParam) As DataTable
            Return ToolsFun.MsDbFun.GetDbTable(parScript.SQL, If(parParam Is Nothing, Nothing, parParam.Params))
        End Function
    End Class
End Namespace
