' Deletes an application record and all its dependent data inside one SQL transaction, committing
' only when every step succeeds. UpdateDeleteData opens a connection and starts a transaction. It
' then hands that transaction to the main-record delete, to each loaded sub-control's DeleteData,
' and to optional cleanups that depend on which controls exist on the page. It relies on page
' state: intDefYear, the record number held in TBAcmWordNum.ToolTip, strLoginUserName and objCtrl1
' to objCtrl7.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web.UI.WebControls
Imports Sys.FileUploadManager
Imports ToolsFun
Imports ToolsFun.WebMsgFun
Imports UI.FlowWebService.Web
Imports System.Web.UI

Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns "Y" after a commit and "N" after any step throws; the error is shown to the user
    ''' before rollback, so callers only check the flag.
    ''' </summary>
    Private Function UpdateDeleteData() As String
        Dim strMsg As String
        Dim cnn As SqlConnection = MsDbFun.NewConn() '資料庫連接字串
        cnn.Open()
        Dim cmm As SqlCommand = cnn.CreateCommand() '要執行的命令物件
        cmm.CommandType = CommandType.Text
        Dim trn As SqlTransaction = cnn.BeginTransaction '宣告一初始交易
        cmm.Connection = cnn '使用 交易事務 必要，避免 death lock
        ' SqlClient requires a command on a connection with a pending local transaction to carry
        ' that transaction, so this binding is needed before any command runs.
        cmm.Transaction = trn
        Try
            ' The record number comes from the ToolTip, not the Text; CInt throws on a blank or
            ' non-numeric value, which falls into the Catch and rolls back.
            DB.BaseSql.DAT.BaseAct.DeleteActMainData(intDefYear, CInt(Trim(Me.TBAcmWordNum.ToolTip)), strLoginUserName, 0, Nothing, trn, Nothing)
            ' A sub-control left as Nothing skips its delete; every call gets the same trn, so all
            ' child deletes roll back together with the main record.
            If objCtrl1 IsNot Nothing Then DirectCast(objCtrl1, AppCtrls.UCProdApply).DeleteData(Nothing, trn)
            If objCtrl2 IsNot Nothing Then objCtrl2.DeleteData(Nothing, trn)
            If objCtrl3 IsNot Nothing Then CType(objCtrl3, AppCtrls.UCActMainProd).DeleteData(Nothing, trn)
            If objCtrl4 IsNot Nothing Then objCtrl4.DeleteData(Type.Missing, trn)
            If objCtrl5 IsNot Nothing Then objCtrl5.DeleteData(Type.Missing, trn)
            If objCtrl6 IsNot Nothing Then objCtrl6.DeleteData(Type.Missing, trn)
            If objCtrl7 IsNot Nothing Then objCtrl7.DeleteData(Type.Missing, trn)

            Dim oCheckBox As CheckBox
            ' Whether the checkbox exists on the page, not whether it is checked, decides if the
            ' cleanup runs; the same holds for the next two checkboxes.
            oCheckBox = FindControl("CBAutoBid")
            If oCheckBox IsNot Nothing Then DB.BaseSql.DAT.BaseBidMDL.DeleteAutoBidData(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, cmm, trn, cnn)
            oCheckBox = FindControl("CBAutoTempPay") '用途：暫付款自動產生傳票記帳
            If oCheckBox IsNot Nothing Then DB.BaseSql.DAT.BasePayMDL.DeleteAutoTempPay(intDefYear, CInt(Trim(TBAcmWordNum.ToolTip)), 0, 1, cmm, trn, cnn)
            oCheckBox = FindControl("CBAcmReserveFlag")
            If oCheckBox IsNot Nothing Then
                Dim cmdSelPara As New DbClass.ParameterCollection
                Dim objPara As New SqlParameter
                With objPara
                    .ParameterName = "@acmYear"
                    .Value = intDefYear
                End With
                cmdSelPara.Add(objPara)
                objPara = New SqlParameter
                With objPara
                    .ParameterName = "@acmWordNum"
                    .Value = TBAcmWordNum.Text
                End With
                cmdSelPara.Add(objPara)
                objPara = New SqlParameter
                With objPara
                    .ParameterName = "@acmNo"
                    ' Val gives 0 for a non-numeric tooltip instead of throwing, and reads leading
                    ' digits, e.g. Val("12a") is 12.
                    .Value = Val(TBAcmWordNum.ToolTip)
                End With
                cmdSelPara.Add(objPara)
                Dim strSql As String = ""
                ' A failure to load the script is swallowed and leaves strSql empty, so the
                ' reserve delete is skipped rather than aborting the whole delete.
                Try
                    strSql = GetSQLTxt("DeleteReserveData.txt", cmdSelPara, Nothing)
                Catch ex As Exception

                End Try
                If strSql <> "" Then
                    MsDbFun.GetDbExec(strSql, cmdSelPara, Nothing, trn)
                End If
            End If
            Dim txtBox As TextBox = FindControl("TBAcmReserveWordNum") '縮小文號
            If txtBox IsNot Nothing Then
                ' The reserve check runs only when a reserve word number was entered.
                If txtBox.Text <> "" Then
                    Dim cmdSelPara As New DbClass.ParameterCollection
                    Dim objPara As New SqlParameter
                    With objPara
                        .ParameterName = "@acmYear"
                        .Value = intDefYear
                    End With
                    cmdSelPara.Add(objPara)
                    objPara = New SqlParameter
                    With objPara
                        .ParameterName = "@acmWordNum"
                        .Value = TBAcmReserveWordNum.Text
                    End With
                    cmdSelPara.Add(objPara)
                    objPara = New SqlParameter
                    With objPara
                        .ParameterName = "@acmNo"
                        .Value = Val(TBAcmWordNum.ToolTip)
                    End With
                    cmdSelPara.Add(objPara)
                    Dim strSql As String = ""
                    ' Unlike the earlier script load, a failure here is rethrown, which rolls back
                    ' every delete.
                    Try
                        strSql = GetSQLTxt("ChkReserveMoney.txt", cmdSelPara, Nothing)
                    Catch ex As Exception
                        Throw

                    End Try
                    Dim dt As DataTable
                    If strSql <> "" Then
                        dt = MsDbFun.GetDbTable(strSql, cmdSelPara, Nothing, trn)
                    End If
                    ' Keeps rows that had a reserved amount but are now overdrawn, e.g.
                    ' ReserveMoney 1000 with MoneyLeft -50 matches, while MoneyLeft 0 does not.
                    dt.DefaultView.RowFilter = "ReserveMoney>0 And MoneyLeft <0 "
                    If dt.DefaultView.Count > 0 Then
                        For i As Integer = 0 To dt.DefaultView.Count - 1
                            ' Each offending row adds its own line, separated by CrLf.
                            If strMsg <> "" Then
                                strMsg = strMsg & vbCrLf
                            End If
                            strMsg = strMsg & "計畫代碼：" & dt.DefaultView.Item(i).Item("acvBizCode") & ";會計科目：" & dt.DefaultView.Item(i).Item("acvPlanCode") & ";用途別：" & dt.DefaultView.Item(i).Item("acvOutlayCode") & " 超出當初所預框的金額"
                        Next
                        ' Throwing here cancels everything deleted above and shows the collected
                        ' lines to the user.
                        Throw New System.Exception(strMsg)
                    Else
                        Try
                            ' When nothing is overdrawn, the same script is loaded again and
                            ' executed as a non-query within the transaction.
                            strSql = GetSQLTxt("ChkReserveMoney.txt", cmdSelPara, Nothing)
                        Catch ex As Exception

                        End Try
                        If strSql <> "" Then
                            MsDbFun.GetDbExec(strSql, cmdSelPara, Nothing, trn)
                        End If


                    End If

                End If
            End If
            ' Reached only when no earlier step threw.
            trn.Commit()
            Return "Y"
        Catch ex As Exception
            WebMsgFun.Show(ex.Message)
            trn.Rollback()
            Return "N"
        Finally
            ' Runs after both commit and rollback, so the connection is always released.
            cmm.Dispose()
            cnn.Close()
            cnn.Dispose()
        End Try
    End Function


End Class
