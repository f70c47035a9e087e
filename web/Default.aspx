<%@ Page AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="UI.ActProdApply.Web.StartPage" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>經費動支申請</title></head>
<body>
<form id="Form1" runat="server">
    <asp:Panel ID="PNSignIn" runat="server" DefaultButton="BtnSignIn">
        帳號 <asp:TextBox ID="TBLoginID" runat="server" />
        密碼 <asp:TextBox ID="TBPassword" runat="server" TextMode="Password" />
        <asp:Button ID="BtnSignIn" runat="server" Text="登入" />
    </asp:Panel>
    <asp:Label ID="LBMsg" runat="server" ForeColor="Red" />
    <asp:Panel ID="PNMenu" runat="server" Visible="false">
        <asp:Label ID="LBUser" runat="server" />
        <asp:BulletedList ID="BLMenu" runat="server" DisplayMode="HyperLink" DataTextField="mnuName" DataValueField="mnuLink" />
    </asp:Panel>
</form>
</body>
</html>
