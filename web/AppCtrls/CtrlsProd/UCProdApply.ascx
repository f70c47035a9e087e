<%@ Control AutoEventWireup="false" CodeBehind="UCProdApply.ascx.vb" Inherits="AppCtrls.UCProdApply" %>
<table class="prodApply">
    <tr>
        <td><asp:Label ID="LBFormName" runat="server" Text="請購資料" /></td>
        <td>
            新增列數<asp:TextBox ID="TBQty" runat="server" Text="1" Width="30px" />
            <asp:Button ID="BtnAddRow" runat="server" Text="新增明細" />
        </td>
    </tr>
    <tr>
        <td colspan="2">
            <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
                <Columns>
                    <asp:TemplateColumn HeaderText="刪除">
                        <ItemTemplate><asp:CheckBox ID="CBdgDel" runat="server" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="品名">
                        <ItemTemplate><asp:TextBox ID="TBdgPrdName" runat="server" Text='<%# Eval("prdName") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="廠商">
                        <ItemTemplate><asp:TextBox ID="TBdgPrdFac" runat="server" Text='<%# Eval("prdFac") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="數量">
                        <ItemTemplate><asp:TextBox ID="TBdgPrdQty" runat="server" Text='<%# Eval("prdQty") %>' Width="60px" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="單價">
                        <ItemTemplate><asp:TextBox ID="TBdgPrdPrice" runat="server" Text='<%# Eval("prdPrice") %>' Width="80px" /></ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:TemplateColumn HeaderText="金額">
                        <ItemTemplate><asp:Label ID="LBdgPrdMoney" runat="server" Text='<%# Eval("prdMoney", "{0:#,0.##}") %>' /></ItemTemplate>
                    </asp:TemplateColumn>
                </Columns>
            </asp:DataGrid>
        </td>
    </tr>
    <tr>
        <td>合計</td>
        <td><asp:Label ID="LBTotalMoney" runat="server" /></td>
    </tr>
</table>
