<%@ Control AutoEventWireup="false" CodeBehind="UCActMain1.ascx.vb" Inherits="UI.ActProdApply.Web.UCActMain1" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ca" %>
<%@ Register Assembly="ActProdLib" Namespace="Sys.FileUploadManager.ServerControl" TagPrefix="fu" %>
<table class="ucActMain1">
    <tr>
        <td><asp:Label ID="LBCountTitle" runat="server" Text="再簽次數" /></td>
        <td><asp:DropDownList ID="DDLAcmNo1" runat="server" AutoPostBack="true" /></td>
        <td><asp:Label ID="LBDateTitle" runat="server" Text="再簽日期" /></td>
        <td><asp:TextBox ID="TBAcmMarkDate1" runat="server" Columns="10" /><ca:Calendar ID="UCM1Date" runat="server" /></td>
    </tr>
    <tr>
        <td><asp:Label ID="LBMoneyTitle" runat="server" Text="再簽金額" /></td>
        <td><asp:TextBox ID="TBAcmMoney1" runat="server" Columns="12" /> <asp:TextBox ID="TBAcmMoney2" runat="server" Columns="12" /></td>
        <td><asp:Label ID="Label1" runat="server" Text="類別大項" /><asp:Literal ID="ltCateGrpText" runat="server" /></td>
        <td><asp:DropDownList ID="DDLAcmCateGrpFlag" runat="server">
                <asp:ListItem Value="0" Text="一般" />
                <asp:ListItem Value="1" Text="大項" />
            </asp:DropDownList></td>
    </tr>
    <tr>
        <td>承辦單位</td>
        <td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
        <td>承辦人</td>
        <td><asp:DropDownList ID="DDLStaffName" runat="server" /> <asp:TextBox ID="TBEmpName" runat="server" Columns="10" /></td>
    </tr>
    <tr>
        <td>受款人</td>
        <td colspan="3"><asp:TextBox ID="TBPayName" runat="server" Columns="40" /></td>
    </tr>
    <tr>
        <td>事由(名稱)</td>
        <td colspan="3"><asp:TextBox ID="TBAcmSubMemo" runat="server" Columns="60" /><input id="BtnSubPhrase" type="button" runat="server" value="片語" /></td>
    </tr>
    <tr>
        <td>事由</td>
        <td colspan="3"><asp:TextBox ID="TBAcmMemo" runat="server" TextMode="MultiLine" Rows="2" Columns="60" /><input id="BtnPhrase" type="button" runat="server" value="片語" /></td>
    </tr>
    <tr>
        <td>經費類別</td>
        <td><asp:DropDownList ID="DDLAcmProdDepCode" runat="server" /></td>
        <td>簽證種類</td>
        <td><asp:DropDownList ID="DDLAcmVisaKind" runat="server" /></td>
    </tr>
    <tr>
        <td>採購方式</td>
        <td><asp:DropDownList ID="DDLAcmProdMethod" runat="server" /></td>
        <td>分機</td>
        <td><asp:TextBox ID="txtacmExt" runat="server" Columns="8" /></td>
    </tr>
    <tr style="<%= strShowRequreDateFlag %>">
        <td>需求單位</td>
        <td><asp:DropDownList ID="DDLRequireDep" runat="server" /> <asp:TextBox ID="TBRequireUserName" runat="server" Columns="10" /></td>
        <td>需求日期</td>
        <td><asp:TextBox ID="TBAcmRequireDate" runat="server" Columns="10" /><ca:Calendar ID="UCRequireDate" runat="server" /></td>
    </tr>
    <tr>
        <td>預付日期</td>
        <td><asp:TextBox ID="TBAcpPrePayDate" runat="server" Columns="10" /><ca:Calendar ID="UCPrePayDate" runat="server" /> 時數 <asp:TextBox ID="TBAcpPayHour" runat="server" Columns="4" /></td>
        <td>歸還日期</td>
        <td><asp:TextBox ID="TBAcpReturnDate" runat="server" Columns="10" /><ca:Calendar ID="UCReturnDate" runat="server" /></td>
    </tr>
    <tr>
        <td>表單</td>
        <td><asp:Label ID="UCLBNowFormName" runat="server" /></td>
        <td>簽核帳號</td>
        <td><asp:DropDownList ID="DDLBPMAccount" runat="server" /> <asp:Label ID="LBNowBPMAccount" runat="server" /> <asp:CheckBox ID="CBAcmAddInMisFlag" runat="server" Text="補入決算" /></td>
    </tr>
    <tr>
        <td>附件</td>
        <td colspan="3"><fu:FileUploadManagerX ID="FileUploadManagerX1" runat="server" /><fu:FileUploadedList ID="FileUploadedList1" runat="server" /></td>
    </tr>
    <tr style="<%= strShowFlag %>">
        <td>會計審核日期</td>
        <td><asp:TextBox ID="TBAcmPassDate" runat="server" Columns="10" /><ca:Calendar ID="UCPassDate" runat="server" /></td>
        <td>審核金額</td>
        <td><asp:TextBox ID="TBAcmPassMoney" runat="server" Columns="12" /> 說明 <asp:TextBox ID="TBAcmPassMemo" runat="server" Columns="20" /></td>
    </tr>
</table>
