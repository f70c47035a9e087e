<%@ Page AutoEventWireup="false" CodeBehind="FrmActProdFlowApply.aspx.vb" Inherits="UI.ActProdApply.Web.FrmActProdFlowApply" %>
<%@ Register Assembly="ActProdLib" Namespace="Sys.FileUploadManager.ServerControl" TagPrefix="fu" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ca" %>
<!DOCTYPE html>
<html>
<head>
    <meta http-equiv="Content-Type" content="text/html; charset=utf-8" />
    <title>動支申請(簽核)</title>
    <script type="text/javascript">
        window.onload = function () {
            // 補充請款 (CheckMod=9) 以外，hdnTBA1Disable = 1 時不可輸入 TBAcmMoney1
            var objHdn = document.getElementById('hdnTBA1Disable'), objTB = document.getElementById('TBAcmMoney1');
            if (objHdn && objTB && objHdn.value == '1') objTB.disabled = true;
        };
        // 存檔鈕按下後先停用，避免重複送出 (BtnSave 的 onclick 再自行送出表單)
        function DisableAfterSubmit() {
            var objBtn = document.getElementById('BtnSave');
            if (objBtn) objBtn.disabled = true;
        }
    </script>
</head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
    <table>
        <tr>
            <td>
                <asp:Button ID="BtnAdd" runat="server" Text="新增" />
                <asp:Button ID="BtnEdit" runat="server" Text="修改" />
                <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
                <asp:Button ID="BtnSave" runat="server" Text="存檔" />
                <asp:Button ID="BtnCancel" runat="server" Text="取消" />
                <asp:Button ID="BtnSend" runat="server" Text="送簽核" />
                <asp:Button ID="BtnSearch" runat="server" Text="查詢" />
                <input type="button" id="BtnPrint1" runat="server" value="列印" />
                <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找動支編號" />
                <input type="hidden" id="TBFindSql" runat="server" />
                <input type="hidden" id="TBOrderTxt" runat="server" />
                <input type="hidden" id="TBModFlag" runat="server" />
                <asp:HiddenField ID="hdnTBA1Disable" runat="server" Value="0" />
                <asp:CheckBox ID="CBCopy" runat="server" Text="複製" />
            </td>
        </tr>
    </table>
    <table>
        <tr>
            <td>動支編號</td>
            <td><asp:TextBox ID="TBAcmWordNum" runat="server" ReadOnly="True" />
                <asp:Label ID="LBShowAllAcmWord" runat="server" /></td>
            <td>請示日期</td>
            <td><asp:TextBox ID="TBAcmMarkDate" runat="server" />
                <ca:Calendar ID="UCDate" runat="server" />
                <ca:Calendar ID="UCNeedDate" runat="server" /></td>
        </tr>
        <tr>
            <td><span id="AddVisaFlagControl" runat="server"><asp:CheckBox ID="CBAddVisa" runat="server" Text="補簽" /></span></td>
            <td>補原動支號 <asp:TextBox ID="TBAcmTopWordNum" runat="server" />
                <asp:TextBox ID="TBAcmNoPrv" runat="server" style="display:none" /></td>
            <td>金額</td>
            <td><asp:TextBox ID="TBAcmMoney" runat="server" />
                補充金額 <asp:TextBox ID="TBAcmMoney1" runat="server" /></td>
        </tr>
        <tr style="<%= strHideFlowUIFlag %>">
            <td>表單</td>
            <td><asp:DropDownList ID="DDLAcmFormName" runat="server" AutoPostBack="True" />
                <asp:Label ID="LBNowFormName" runat="server" /></td>
            <td>簽核帳號</td>
            <td><asp:DropDownList ID="DDLBPMAccount" runat="server" />
                <asp:Label ID="LBNowBPMAccount" runat="server" /></td>
        </tr>
        <tr>
            <td>分機</td>
            <td><asp:TextBox ID="txtacmExt" runat="server" /></td>
            <td colspan="2"><asp:CheckBox ID="CBAcmAddInMisFlag" runat="server" Text="加入MIS" />
                <asp:Label ID="LBProdNum" runat="server" /></td>
        </tr>
        <tr>
            <td>附件</td>
            <td colspan="3"><fu:FileUploadManagerX ID="FileUploadManagerX1" runat="server" />
                <fu:FileUploadedList ID="FileUploadedList1" runat="server" /></td>
        </tr>
        <tr>
            <td>承辦單位</td>
            <td><asp:DropDownList ID="DDLWorkDep" runat="server" AutoPostBack="True" /></td>
            <td>承辦人</td>
            <td><asp:TextBox ID="TBEmpName" runat="server" />
                <asp:DropDownList ID="DDLStaffName" runat="server" /></td>
        </tr>
        <tr>
            <td>事由(名稱)</td>
            <td colspan="3"><asp:TextBox ID="TBAcmSubMemo" runat="server" Width="400px" />
                <input type="button" id="BtnSubPhrase" runat="server" value="片語" /></td>
        </tr>
        <tr>
            <td>事由</td>
            <td colspan="3"><asp:TextBox ID="TBAcmMemo" runat="server" TextMode="MultiLine" Width="400px" />
                <input type="button" id="BtnPhrase" runat="server" value="片語" /></td>
        </tr>
        <tr>
            <td>需求日期</td>
            <td><asp:TextBox ID="TBAcmRequireDate" runat="server" />
                <ca:Calendar ID="UCRequireDate" runat="server" /></td>
            <td>預付日期</td>
            <td><asp:TextBox ID="TBAcpPrePayDate" runat="server" />
                <ca:Calendar ID="UCPrePayDate" runat="server" /></td>
        </tr>
        <tr>
            <td>服務時數</td>
            <td><asp:TextBox ID="TBAcpPayHour" runat="server" /></td>
            <td>退件日期</td>
            <td><asp:TextBox ID="TBAcpReturnDate" runat="server" />
                <ca:Calendar ID="UCReturnDate" runat="server" /></td>
        </tr>
        <tr>
            <td colspan="4">
                <asp:CheckBox ID="CBAllowanceFlag" runat="server" Text="零用金" />
                <asp:CheckBox ID="CBDocFlag" runat="server" Text="明細帳" />
                <asp:CheckBox ID="CBAcmActKind" runat="server" Text="不需請購" />
                <asp:CheckBox ID="CBSeparateFlag" runat="server" Text="分批" />
                <asp:CheckBox ID="CBEPayment" runat="server" Text="電子支付" />
                <asp:CheckBox ID="CBAutoBid" runat="server" Text="自動產生投標單" />
                <asp:CheckBox ID="CBAutoTempPay" runat="server" Text="自動產生暫付款" />
            </td>
        </tr>
        <tr>
            <td><asp:CheckBox ID="CBAcmReserveFlag" runat="server" Text="預留" /></td>
            <td>預留動支號 <asp:TextBox ID="TBAcmReserveWordNum" runat="server" /></td>
            <td><asp:Label ID="Label2" runat="server" Text="審核" /></td>
            <td><asp:Literal ID="ltCateGrpText" runat="server" Text="類別大項：" Visible="False" />
                <asp:DropDownList ID="CBCateGrpFlag" runat="server" Visible="False">
                    <asp:ListItem Value="0" Text="一般" />
                    <asp:ListItem Value="1" Text="大項" />
                </asp:DropDownList>
                <asp:TextBox ID="TBCateGrpFlag" runat="server" style="display:none" /></td>
        </tr>
        <tr>
            <td colspan="4">
                <asp:CheckBox ID="CBAcmUnitPassFlag" runat="server" Text="單位主管審核" />
                <asp:CheckBox ID="CBSecrearyFlag" runat="server" Text="秘書室複核" />
                <asp:CheckBox ID="CBAcmPassFlag" runat="server" Text="會計審核" />
                <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="會計主任審核" />
            </td>
        </tr>
    </table>
    <table id="TablePass" runat="server">
        <tr>
            <td><asp:Label ID="LBPassDate" runat="server" Text="核定日期" /><asp:Label ID="Label1" runat="server" /></td>
            <td><asp:TextBox ID="TBAcmPassDate" runat="server" />
                <ca:Calendar ID="UCPassDate" runat="server" /></td>
        </tr>
    </table>
    <asp:PlaceHolder ID="PlaceHolder1" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder2" runat="server" />
    <asp:PlaceHolder ID="PlaceHolder3" runat="server" />
    <table>
        <tr>
            <td>
                月份
                <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
                    <asp:ListItem Value="0" Text="全年" />
                    <asp:ListItem Value="1" Text="1月" />
                    <asp:ListItem Value="2" Text="2月" />
                    <asp:ListItem Value="3" Text="3月" />
                    <asp:ListItem Value="4" Text="4月" />
                    <asp:ListItem Value="5" Text="5月" />
                    <asp:ListItem Value="6" Text="6月" />
                    <asp:ListItem Value="7" Text="7月" />
                    <asp:ListItem Value="8" Text="8月" />
                    <asp:ListItem Value="9" Text="9月" />
                    <asp:ListItem Value="10" Text="10月" />
                    <asp:ListItem Value="11" Text="11月" />
                    <asp:ListItem Value="12" Text="12月" />
                </asp:DropDownList>
                單位 <asp:DropDownList ID="DDLSortDep" runat="server" AutoPostBack="True" />
                審核 <asp:DropDownList ID="DDLSortPassFlag" runat="server" AutoPostBack="True">
                    <asp:ListItem Value="0" Text="未審核" />
                    <asp:ListItem Value="1" Text="已審核" />
                    <asp:ListItem Value="" Text="全部" Selected="True" />
                </asp:DropDownList>
                筆數 <asp:Label ID="LBRecordCnt" runat="server" />
            </td>
        </tr>
    </table>
    <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" AllowSorting="True" PageSize="10">
        <SelectedItemStyle BackColor="#FFFFCC" />
        <PagerStyle Mode="NumericPages" />
        <Columns>
            <asp:ButtonColumn CommandName="Select" Text="選" />
            <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
            <asp:BoundColumn DataField="acmNo" HeaderText="序號" SortExpression="acmNo" />
            <asp:BoundColumn DataField="acmMarkDate" HeaderText="請示日期" SortExpression="acmMarkDate" DataFormatString="{0:yyyy/MM/dd}" />
            <asp:BoundColumn DataField="DepName" HeaderText="承辦單位" SortExpression="acmWorkUnitNo" />
            <asp:BoundColumn DataField="acmWorkUserNo" HeaderText="承辦人" SortExpression="acmWorkUserNo" />
            <asp:BoundColumn DataField="acmMoney" HeaderText="金額" SortExpression="acmMoney" DataFormatString="{0:#,0}" />
            <asp:BoundColumn DataField="acmSubMemo" HeaderText="事由(名稱)" />
            <asp:BoundColumn DataField="acmMemo" HeaderText="事由" />
            <asp:BoundColumn DataField="acmPassFlag" HeaderText="會計審核" />
            <asp:BoundColumn DataField="AcmProdAPNum" HeaderText="請購" />
            <asp:BoundColumn DataField="AcmProdBQNum" HeaderText="投標" />
            <asp:BoundColumn DataField="AcmProdTmpNum" HeaderText="暫付" />
            <asp:BoundColumn DataField="acmSecrearyFlag" HeaderText="秘書室" />
            <asp:BoundColumn DataField="acmWordNum" HeaderText="動支編號" SortExpression="acmWordNum" />
            <asp:BoundColumn DataField="acmUnitPassFlag" HeaderText="單位審核" />
        </Columns>
    </asp:DataGrid>
</form>
</body>
</html>
