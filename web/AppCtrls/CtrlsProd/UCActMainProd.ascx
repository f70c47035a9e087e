<%@ Control AutoEventWireup="false" CodeBehind="UCActMainProd.ascx.vb" Inherits="AppCtrls.UCActMainProd" %>
<table class="actMainProd">
    <tr>
        <td>核定廠商</td>
        <td><asp:Label ID="LBAcmProdFac" runat="server" /></td>
        <td>核定金額</td>
        <td><asp:Label ID="LBAcmProdMoney" runat="server" /></td>
        <td>數量</td>
        <td><asp:Label ID="LBAcmProdQty" runat="server" /></td>
        <td>報價日期</td>
        <td><asp:TextBox ID="TBAcmQuotDate" runat="server" Width="80px" /></td>
    </tr>
</table>
