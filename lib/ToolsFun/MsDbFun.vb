Imports System.Data.SqlClient
Imports System.Web.Configuration

Namespace ToolsFun.DbClass
    ''' <summary>SqlParameters handed to MsDbFun; pages add to it and loop over it.</summary>
    Public Class ParameterCollection
        Inherits List(Of SqlParameter)
    End Class
End Namespace

Namespace ToolsFun
    ''' <summary>SQL Server access: a new connection on SqlDbConnStr, and commands run on the caller's
    ''' connection and transaction when given, else on a connection of their own.</summary>
    Public Module MsDbFun

        ''' <summary>
        ''' An explicit connection string wins; otherwise the named entry is read from the
        ''' configuration, with "SqlDbConnStr" used by default. The connection is returned closed.
        ''' </summary>
        Public Function NewConn(Optional ByVal parConnStr As String = Nothing, Optional ByVal parConnName As String = Nothing) As SqlConnection
            If String.IsNullOrEmpty(parConnStr) Then
                parConnStr = WebConfigurationManager.ConnectionStrings(If(String.IsNullOrEmpty(parConnName), "SqlDbConnStr", parConnName)).ConnectionString
            End If
            Return New SqlConnection(parConnStr)
        End Function

        ''' <summary>
        ''' The argument is ByRef so the caller's variable ends up as Nothing; a second call on it
        ''' then does nothing.
        ''' </summary>
        Public Sub CloseConn(ByRef parConn As SqlConnection)
            If parConn IsNot Nothing Then
                If parConn.State <> ConnectionState.Closed Then parConn.Close()
                parConn.Dispose()
                parConn = Nothing
            End If
        End Sub

        Private Function MakeCmd(ByVal parSql As String, ByVal parParams As DbClass.ParameterCollection, ByVal parTimeOut As Integer) As SqlCommand
            Dim objCmd As New SqlCommand(parSql)
            If parParams IsNot Nothing Then
                For Each objPara As SqlParameter In parParams
                    ' The caller's own parameter object gets DBNull.Value here, before it is
                    ' cloned.
                    If objPara.Value Is Nothing Then objPara.Value = DBNull.Value
                    ' a parameter belongs to one command at a time: hand on a copy
                    objCmd.Parameters.Add(CType(CType(objPara, ICloneable).Clone(), SqlParameter))
                Next
            End If
            ' A negative timeout keeps the command's default.
            If parTimeOut >= 0 Then objCmd.CommandTimeout = parTimeOut
            Return objCmd
        End Function

        ''' <summary>Runs parCmd on the caller's transaction or connection, else on an own connection that is closed afterwards.</summary>
        Private Function Run(Of T)(ByVal objCmd As SqlCommand, ByVal parConn As SqlConnection, ByVal parTrans As SqlTransaction, ByVal parWork As Func(Of SqlCommand, T)) As T
            ' With a transaction, the command uses that transaction's connection as it is. It is
            ' neither opened nor closed here, so the transaction's owner keeps control of its
            ' lifetime.
            If parTrans IsNot Nothing Then
                objCmd.Connection = parTrans.Connection
                objCmd.Transaction = parTrans
                Return parWork(objCmd)
            End If
            ' A command that already carries a connection keeps using it when no connection is
            ' passed.
            If parConn Is Nothing AndAlso objCmd.Connection IsNot Nothing Then parConn = objCmd.Connection
            If parConn IsNot Nothing Then
                objCmd.Connection = parConn
                Dim blnOpened As Boolean = False
                ' Only a connection opened here is closed afterwards; one the caller opened stays
                ' open for its next commands.
                If parConn.State = ConnectionState.Closed Then parConn.Open() : blnOpened = True
                Try
                    Return parWork(objCmd)
                Finally
                    If blnOpened Then parConn.Close()
                End Try
            End If
            ' With neither a transaction nor a connection, a fresh connection serves just this one
            ' command and is disposed at once. Results are already read into memory by then: Fill
            ' fills a DataTable and Scalar returns a value.
            Using objConn As SqlConnection = NewConn()
                objConn.Open()
                objCmd.Connection = objConn
                Return parWork(objCmd)
            End Using
        End Function

        Private Function Scalar(ByVal objCmd As SqlCommand) As Object
            ' ExecuteScalar gives Nothing when no row comes back, and DBNull for a NULL value;
            ' both end up as Nothing.
            Dim objVal As Object = objCmd.ExecuteScalar()
            If objVal Is DBNull.Value Then Return Nothing
            Return objVal
        End Function

        Private Function Fill(ByVal objCmd As SqlCommand) As DataTable
            Dim objDT As New DataTable
            Using objDA As New SqlDataAdapter(objCmd)
                objDA.Fill(objDT)
            End Using
            Return objDT
        End Function

        ''' <summary>First column of the first row, Nothing when there is no row or the value is NULL.</summary>
        Public Function GetDbVal(ByVal parSql As String, Optional ByVal parParams As DbClass.ParameterCollection = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As Object
            Return Run(MakeCmd(parSql, parParams, parTimeOut), parConn, parTrans, AddressOf Scalar)
        End Function

        Public Function GetDbVal(ByVal parCmd As SqlCommand, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As Object
            ' The timeout is set on the caller's command itself.
            If parTimeOut >= 0 Then parCmd.CommandTimeout = parTimeOut
            ' A command already enlisted in a transaction stays in it when none is passed, so Run
            ' takes the transaction path.
            If parTrans Is Nothing Then parTrans = parCmd.Transaction
            Return Run(parCmd, parConn, parTrans, AddressOf Scalar)
        End Function

        Public Function GetDbTable(ByVal parSql As String, Optional ByVal parParams As DbClass.ParameterCollection = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As DataTable
            Return Run(MakeCmd(parSql, parParams, parTimeOut), parConn, parTrans, AddressOf Fill)
        End Function

        ''' <summary>Runs a statement; returns the affected-row count.</summary>
        Public Function GetDbExec(ByVal parSql As String, Optional ByVal parParams As DbClass.ParameterCollection = Nothing, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing, Optional ByVal parTimeOut As Integer = -1) As Integer
            Return Run(MakeCmd(parSql, parParams, parTimeOut), parConn, parTrans, Function(c) c.ExecuteNonQuery())
        End Function

        ''' <summary>The next number of parItemField within parYearField = parYear in parTable, left-padded with zeros to parLen
        ''' when parPad is True.</summary>
        Public Function GetDbTableYearInc(ByVal parTable As String, ByVal parYearField As String, ByVal parYear As Integer, ByVal parItemField As String, ByVal parLen As Integer, ByVal parPad As Boolean, Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As String
            Dim objParams As New DbClass.ParameterCollection
            objParams.Add(New SqlParameter("@parYear", parYear))
            ' This runs within the caller's connection or transaction when one is given, so the
            ' number is read in the same unit of work as the insert that uses it.
            Dim objVal As Object = GetDbVal("SELECT MAX(" & parItemField & ") FROM " & parTable & " WHERE " & parYearField & " = @parYear", objParams, parConn, parTrans)
            ' A year with no rows (MAX is NULL) starts at 1. A MAX of 41 gives 42, which becomes
            ' "0042" when parPad is True and parLen is 4. A number longer than parLen is not cut.
            Dim lngNext As Long = If(objVal Is Nothing, 0L, CLng(objVal)) + 1
            Return If(parPad, lngNext.ToString().PadLeft(parLen, "0"c), lngNext.ToString())
        End Function

    End Module
End Namespace
