' Builds the page's application form at run time by loading user controls into placeholders 1, 2,
' 3, 4, 5 and 7 once initialization completes. Two of those controls then pull values from the
' page through events. The visa control raises events answered here by reading page text boxes for
' the word number, the top word number and the previous number, and the main product control
' raises events routed to page handlers. Each control is held in a pair of fields, the loaded
' control and its typed cast, and both are set to Nothing when loading fails. Option Strict Off
' lets the text-to-number and control assignments below convert implicitly.
Option Strict Off
Option Explicit On


Imports ComponentArt.Web.UI.Calendar
Imports UI.UserControl.UCDate
Imports VBReportWeb

Imports BaseComFun.MultiCoFun
Imports ProdBudgetCheck.Web.BudgetCheck
Imports ProdBudgetCheck.BudgetCheckBiz
Imports UI.UserControl.UCCboItemsBindFromTable.BindFromOtherTable
Imports UI.UserControl.UCCboItemsBindFromTable.BindFromOtherTable.DataTableCboItems
Imports UI.UserControl.UCCboItemsBindFromTable.BindFromOtherTable.DataTableCboItems.ItemsData



Imports UI.UserControl.UCCboItemsBindFromTable






Partial Public Class FrmActProdFlowApply
    Inherits System.Web.UI.Page

#Region "重载方法"

    ''' <summary>
    ''' The controls are created on every request, postbacks included, at InitComplete. ASP.NET
    ''' restores view state and raises control events only for controls that already exist in the
    ''' tree at that point.
    ''' </summary>
    Private Sub FrmTravelApply_InitComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.InitComplete
        Dim Ctrl As System.Web.UI.WebControls.PlaceHolder

        Ctrl = CType(FindControl("PlaceHolder1"), System.Web.UI.WebControls.PlaceHolder)
        If Not Ctrl Is Nothing Then
            Try
                objTmpCtrl1 = LoadControl("..\AppCtrls\CtrlsProd\UCProdApply.ascx")
                objCtrl1 = CType(objTmpCtrl1, AppCtrls.UCProdApply)
                If Not objCtrl1 Is Nothing Then
                    Ctrl.Controls.Add(objCtrl1)
                End If
            Catch ex As Exception
                ' A failed load or cast is swallowed. Both fields end up Nothing, so the page
                ' still renders without this section, and any code that uses them must test for
                ' Nothing first.
                objTmpCtrl1 = Nothing
                objCtrl1 = Nothing
            End Try

        End If

        Ctrl = CType(FindControl("PlaceHolder2"), System.Web.UI.WebControls.PlaceHolder)
        If Not Ctrl Is Nothing Then
            Try
                objTmpCtrl2 = LoadControl("AppCtrls\CtrlsAct\UCActVisa.ascx")
                objCtrl2 = CType(objTmpCtrl2, UCActVisa)
                If Not objCtrl2 Is Nothing Then
                    Ctrl.Controls.Add(objCtrl2)
                End If
                ' These handlers let the visa control ask the page for values it does not own,
                ' such as the mark date, the previous number, the top word number and the word
                ' number. The handlers are attached only after the control is added, and only when
                ' the cast succeeded.
                If Not objCtrl2 Is Nothing Then
                    AddHandler objCtrl2.GetAcmMarkDate, AddressOf SetAcmMarkDateForObj
                End If
                If Not objCtrl2 Is Nothing Then
                    AddHandler objCtrl2.GetSuppliemtAcmNo, AddressOf GetSuppliemtAcmNo
                End If
                If Not objCtrl2 Is Nothing Then
                    AddHandler objCtrl2.GetTopWordNum, AddressOf GetTopWordNum
                End If
                If Not objCtrl2 Is Nothing Then
                    AddHandler objCtrl2.GetAcmWordNum, AddressOf SetCtrlAcmWordNum
                End If


            Catch ex As Exception
                objTmpCtrl2 = Nothing
                objCtrl2 = Nothing
            End Try

        End If

        Ctrl = CType(FindControl("PlaceHolder3"), System.Web.UI.WebControls.PlaceHolder)
        If Not Ctrl Is Nothing Then
            Try
                objTmpCtrl3 = LoadControl("..\AppCtrls\CtrlsProd\UCActMainProd.ascx")
                objCtrl3 = CType(objTmpCtrl3, AppCtrls.UCActMainProd)
                If Not objCtrl3 Is Nothing Then
                    Ctrl.Controls.Add(objCtrl3)
                End If
                ' The main product control reports its factory, status and quotation flag back to
                ' the page through these three events.
                If Not objCtrl3 Is Nothing Then
                    AddHandler objCtrl3.GetAcmProdFac, AddressOf SetAllAcmProdFac
                End If
                If Not objCtrl3 Is Nothing Then
                    AddHandler objCtrl3.GetCBStatus, AddressOf SetCBStatus
                End If
                If Not objCtrl3 Is Nothing Then
                    AddHandler objCtrl3.SetQuotFlag, AddressOf SetQuotFlag
                End If

            Catch ex As Exception
                objTmpCtrl3 = Nothing
                objCtrl3 = Nothing
            End Try
        End If


        Ctrl = CType(FindControl("PlaceHolder4"), System.Web.UI.WebControls.PlaceHolder)
        If Not Ctrl Is Nothing Then
            Try
                objTmpCtrl4 = LoadControl("..\AppCtrlGrpItem\CtrlGrpItemData.ascx")
                ' No cast is applied here; the loaded control is kept as is, under Option Strict
                ' Off.
                objCtrl4 = objTmpCtrl4
                If Not objCtrl4 Is Nothing Then
                    Ctrl.Controls.Add(objCtrl4)
                End If
            Catch ex As Exception
                objTmpCtrl4 = Nothing
                objCtrl4 = Nothing
            End Try
        End If

        Ctrl = CType(FindControl("PlaceHolder5"), System.Web.UI.WebControls.PlaceHolder)
        If Not Ctrl Is Nothing Then
            Try
                objTmpCtrl5 = LoadControl("..\AppCtrlInformDep\UCInformDep.ascx")
                objCtrl5 = objTmpCtrl5
                If Not objCtrl5 Is Nothing Then
                    Ctrl.Controls.Add(objCtrl5)
                End If

            Catch ex As Exception
                objTmpCtrl5 = Nothing
                objCtrl5 = Nothing
            End Try
        End If


        Ctrl = CType(FindControl("PlaceHolder7"), System.Web.UI.WebControls.PlaceHolder)
        If Not Ctrl Is Nothing Then
            Try
                objTmpCtrl7 = LoadControl("..\AppCtrlGrpItem\CtrlPayGrpItemData.ascx")
                objCtrl7 = objTmpCtrl7
                If Not objCtrl7 Is Nothing Then
                    Ctrl.Controls.Add(objCtrl7)
                End If
            Catch ex As Exception
                objTmpCtrl7 = Nothing
                objCtrl7 = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pushes the page's word-number text into the visa control whenever that control raises
    ''' GetAcmWordNum. The text converts implicitly to the field's type.
    ''' </summary>
    Private Sub SetCtrlAcmWordNum()
        objCtrl2.intCtrlAcmWordNum = TBAcmWordNum.Text
    End Sub

    ''' <summary>
    ''' Returns the previous number through the ByRef argument. The value read on the first line is
    ''' always overwritten below, where the text box found by FindControl wins. When that text box
    ''' is missing or empty, intDefAcmNoPrv is used instead.
    ''' </summary>
    Private Sub GetSuppliemtAcmNo(ByRef parAcmNo As Integer)
        parAcmNo = Val(TBAcmNoPrv.Text)
        Dim tmpAcmPrv As System.Web.UI.WebControls.TextBox

        tmpAcmPrv = CType(FindControl("TBAcmNoPrv"), System.Web.UI.WebControls.TextBox)
        If Not tmpAcmPrv Is Nothing Then
            If tmpAcmPrv.Text = "" Then
                parAcmNo = intDefAcmNoPrv
            Else
                ' Val reads leading digits only, so "12A" gives 12 and "A12" gives 0. The Double
                ' result is then rounded on assignment to the Integer argument.
                parAcmNo = Val(tmpAcmPrv.Text)
            End If
        Else
            parAcmNo = intDefAcmNoPrv

        End If
    End Sub
    ''' <summary>
    ''' Answers the visa control's GetTopWordNum event with the raw text of TBAcmTopWordNum,
    ''' unparsed.
    ''' </summary>
    Private Sub GetTopWordNum(ByRef parTopWordNum As String)
        parTopWordNum = TBAcmTopWordNum.Text
    End Sub
#End Region

#Region "定义变量"


#End Region


End Class
