Imports System.Data.SqlClient

Namespace MyDBTools
    Public Class DBSQLTool
        ''' <summary>Makes connection, transaction and command ready for a unit of work. With no transaction
        ''' given it opens one (on parConn, else on a new SqlDbConnStr connection), fills the three
        ''' arguments and returns True: the caller commits, rolls back and disposes. With a transaction
        ''' given it only fills what is missing and returns False (the transaction belongs to its opener).</summary>
        Public Shared Function CheckConnection(ByRef parCmd As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parConn As SqlConnection) As Boolean
            Dim blnOwn As Boolean = False
            If parTrans Is Nothing Then
                If parConn Is Nothing Then parConn = ToolsFun.MsDbFun.NewConn()
                If parConn.State = ConnectionState.Closed Then parConn.Open()
                parTrans = parConn.BeginTransaction()
                blnOwn = True
            ElseIf parConn Is Nothing Then
                parConn = parTrans.Connection
            End If
            If parCmd Is Nothing Then parCmd = New SqlCommand()
            parCmd.Connection = parConn
            parCmd.Transaction = parTrans
            Return blnOwn
        End Function
    End Class
End Namespace
