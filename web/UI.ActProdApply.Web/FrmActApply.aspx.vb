' Builds an application-entry page by loading several user controls into placeholders and letting
' two of them pull values from the page's own text boxes through events. During InitComplete each
' placeholder is looked up by ID, its .ascx is loaded and added, and for the second and third
' controls page methods are subscribed to their events. Loaded controls are kept in paired
' objTmpCtrlN/objCtrlN fields, both reset to Nothing when loading fails, so later code must check
' them before use. The callbacks either return values through ByRef parameters or push a page
' value into the control.
Imports System
Imports System.Math
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ComponentArt.Web.UI
Imports System.Web

Imports AppCtrls

Partial Public Class FrmActApply
    Inherits System.Web.UI.Page

#Region "页面设置"

#Region "控件变量-只读"
    ''' <summary>
    ''' Declared controls bound to the markup; the text boxes here are the sources the event
    ''' callbacks below read from.
    ''' </summary>
    Protected WithEvents CBAddVisa As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBAcmNoPrv As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBCateGrpFlag As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBProdNum As System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents ltCateGrpText As System.Web.UI.WebControls.Literal
    Protected WithEvents CBCateGrpFlag As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBAcmWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMoney As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmTopWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmMarkDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLWorkDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBEmpName As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmSubMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnSubPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBAcmMemo As System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnPhrase As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents TBAcpPrePayDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcpPayHour As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcpReturnDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TBAcmRequireDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents TBAcmReserveWordNum As System.Web.UI.WebControls.TextBox
    Protected WithEvents LBShowAllAcmWord As System.Web.UI.WebControls.Label
    Protected WithEvents PlaceHolder2 As System.Web.UI.WebControls.PlaceHolder

    ''' <summary>
    ''' Record-action buttons.
    ''' </summary>
    Protected WithEvents BtnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents BtnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents BtnDelete As System.Web.UI.WebControls.Button
    Protected WithEvents BtnSave As System.Web.UI.WebControls.Button
    Protected WithEvents BtnCancel As System.Web.UI.WebControls.Button

    Protected WithEvents BtnSearch As System.Web.UI.WebControls.Button
    Protected WithEvents BtnPrint1 As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents CBCopy As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TBSearchSql As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Hidden inputs round-trip their values through the browser between postbacks.
    ''' </summary>
    Protected WithEvents TBFindSql As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBOrderTxt As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents TBModFlag As System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' The grid plus month, department and pass-flag drop-downs used to filter and list records.
    ''' </summary>
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents LBRecordCnt As System.Web.UI.WebControls.Label
    Protected WithEvents DDLSortMonth As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortDep As System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLSortPassFlag As System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' ComponentArt calendar pickers.
    ''' </summary>
    Protected WithEvents UCDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCNeedDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPassDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCReturnDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCPrePayDate As ComponentArt.Web.UI.Calendar
    Protected WithEvents UCRequireDate As ComponentArt.Web.UI.Calendar
#End Region

    ''' <summary>
    ''' Runs before view state is loaded on postback, so controls added here exist in time to get
    ''' their posted state back. Each placeholder is handled the same way: if it is absent the
    ''' control is not loaded, and its fields keep whatever they held before.
    ''' </summary>
    Private Sub FrmTravelApply_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        '加载控件
        Dim objPlaceHolder As System.Web.UI.WebControls.PlaceHolder
        ' FindControl returns Nothing when the markup has no control with this ID, which skips
        ' loading entirely.
        objPlaceHolder = Me.FindControl("PlaceHolder1")
        If objPlaceHolder IsNot Nothing Then
            ' Any exception from loading or adding is swallowed, leaving the page to render
            ' without this control.
            Try
                '载入控件
                objTmpCtrl1 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                ' Both fields point at the same loaded instance.
                objCtrl1 = objTmpCtrl1
                If objCtrl1 IsNot Nothing Then
                    objPlaceHolder.Controls.Add(objCtrl1)
                End If
            Catch ex As Exception
                ' Clearing both fields lets later code test objCtrl1 for Nothing instead of
                ' holding a half-added control.
                objTmpCtrl1 = Nothing
                objCtrl1 = Nothing
            End Try
        End If

        ' Unlike the other placeholders, this path has no leading parent-folder segment, so it
        ' resolves relative to this page's own folder.
        objPlaceHolder = Me.FindControl("PlaceHolder2")
        If objPlaceHolder IsNot Nothing Then
            Try
                '载入控件
                objTmpCtrl2 = Me.LoadControl("AppCtrls\CtrlsAct\UCActVisa.ascx")
                objCtrl2 = objTmpCtrl2
                If objCtrl2 IsNot Nothing Then
                    objPlaceHolder.Controls.Add(objCtrl2)
                End If
                ' Each subscription is guarded separately; if the load failed the handlers are not
                ' attached and the control never calls back.
                If objCtrl2 IsNot Nothing Then
                    ' When the control raises this event, the page supplies the mark date through
                    ' SetAcmMarkDateForObj.
                    AddHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
                End If
                If objCtrl2 IsNot Nothing Then
                    AddHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
                End If
                If objCtrl2 IsNot Nothing Then
                    AddHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum
                End If
                If objCtrl2 IsNot Nothing Then
                    AddHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
                End If
            Catch ex As Exception
                objTmpCtrl2 = Nothing
                objCtrl2 = Nothing
            End Try
        End If

        ' The product control gets three handlers so it can report factory data, checkbox status
        ' and the quote flag back to the page.
        objPlaceHolder = Me.FindControl("PlaceHolder3")
        If objPlaceHolder IsNot Nothing Then
            Try
                '载入控件
                objTmpCtrl3 = Me.LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                objCtrl3 = objTmpCtrl3
                If objCtrl3 IsNot Nothing Then
                    objPlaceHolder.Controls.Add(objCtrl3)
                End If
                If objCtrl3 IsNot Nothing Then
                    AddHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
                End If
                If objCtrl3 IsNot Nothing Then
                    AddHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
                End If
                If objCtrl3 IsNot Nothing Then
                    AddHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
                End If
            Catch ex As Exception
                objTmpCtrl3 = Nothing
                objCtrl3 = Nothing
            End Try
        End If

        ' Plain load-and-add with no events wired; the same pattern follows for placeholders 5 and
        ' 7.
        objPlaceHolder = Me.FindControl("PlaceHolder4")
        If objPlaceHolder IsNot Nothing Then
            Try
                '载入控件
                objTmpCtrl4 = Me.LoadControl("..\AppCtrlGrpItem\CtrlGrpItemData.ascx")
                objCtrl4 = objTmpCtrl4
                If objCtrl4 IsNot Nothing Then
                    objPlaceHolder.Controls.Add(objCtrl4)
                End If
            Catch ex As Exception
                objTmpCtrl4 = Nothing
                objCtrl4 = Nothing
            End Try
        End If

        objPlaceHolder = Me.FindControl("PlaceHolder5")
        If objPlaceHolder IsNot Nothing Then
            Try
                '载入控件
                objTmpCtrl5 = Me.LoadControl("..\AppCtrlInformDep\UCInformDep.ascx")
                objCtrl5 = objTmpCtrl5
                If objCtrl5 IsNot Nothing Then
                    objPlaceHolder.Controls.Add(objCtrl5)
                End If
            Catch ex As Exception
                objTmpCtrl5 = Nothing
                objCtrl5 = Nothing
            End Try
        End If

        objPlaceHolder = Me.FindControl("PlaceHolder7")
        If objPlaceHolder IsNot Nothing Then
            Try
                '载入控件
                objTmpCtrl7 = Me.LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = objTmpCtrl7
                If objCtrl7 IsNot Nothing Then
                    objPlaceHolder.Controls.Add(objCtrl7)
                End If
            Catch ex As Exception
                objTmpCtrl7 = Nothing
                objCtrl7 = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handler for the second control's GetAcmWordNum event; it pushes the page's word-number text
    ''' into the control rather than returning it.
    ''' </summary>
    Private Sub SetCtrlAcmWordNum()
        ' Assigns the raw text to the control's member.
        objCtrl2.intCtrlAcmWordNum = TBAcmWordNum.Text
    End Sub

    ''' <summary>
    ''' 设定公文编号
    ''' </summary>
    ''' <param name="parAcmNo"></param>
    ''' <remarks></remarks>
    Private Sub GetSuppliemtAcmNo(ByRef parAcmNo As Integer)
        ' Val reads leading digits, so "15" gives 15, "7x" gives 7 and "abc" gives 0; CInt then
        ' rounds, so "2.5" gives 2.
        parAcmNo = CInt(Val(TBAcmNoPrv.Text))
        Dim objControl As System.Web.UI.WebControls.TextBox
        ' The value finally returned is decided by this lookup, not by the line above.
        objControl = Me.FindControl("TBAcmNoPrv")
        If objControl IsNot Nothing Then
            ' An empty box falls back to intDefAcmNoPrv rather than 0.
            If objControl.Text = "" Then
                parAcmNo = intDefAcmNoPrv
            Else
                ' Same Val/CInt conversion, so non-numeric text yields 0 rather than the default.
                parAcmNo = CInt(Val(objControl.Text))
            End If
        Else
            ' With no TBAcmNoPrv control found, the default is returned.
            parAcmNo = intDefAcmNoPrv
        End If
    End Sub

    ''' <summary>
    ''' 设定公文标题语法选择的文字
    ''' </summary>
    ''' <param name="parTopWordNum"></param>
    ''' <remarks></remarks>
    Private Sub GetTopWordNum(ByRef parTopWordNum As String)
        ' Returns the text unchanged through the ByRef parameter, including an empty string when
        ' nothing was entered.
        parTopWordNum = TBAcmTopWordNum.Text
    End Sub

#End Region


End Class
