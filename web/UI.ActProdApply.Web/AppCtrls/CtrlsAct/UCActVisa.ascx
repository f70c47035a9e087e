<%@ Control AutoEventWireup="false" CodeBehind="UCActVisa.ascx.vb" Inherits="UI.ActProdApply.Web.UCActVisa" %>
<table>
    <tr>
        <td>
            <asp:CheckBox ID="CBOtherBgtDep" runat="server" Text="使用其他單位預算" AutoPostBack="True" />
            新增 <asp:TextBox ID="TBQty" runat="server" Text="1" Width="30px" /> 列
            <asp:CheckBox ID="CBCopy" runat="server" Text="複製末列" />
            <asp:Button ID="BtnAddRow" runat="server" Text="新增明細" />
            <asp:Button ID="Btn1" runat="server" Text="重新整理" />
            <input type="hidden" id="savescrollpos" runat="server" />
        </td>
    </tr>
</table>
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
    <Columns>
        <asp:TemplateColumn HeaderText="刪除">
            <ItemTemplate>
                <asp:CheckBox ID="CBdgDel" runat="server" />
                <asp:Label ID="LBdgAcvNo" runat="server" Text='<%# Eval("acvNo") %>' />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="跨年度">
            <ItemTemplate>
                <asp:CheckBox ID="CBNextYearFlag" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算年/月">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvBgtYear" runat="server" Width="40px" />/<asp:TextBox ID="TBdgAcvBgtMonth" runat="server" Width="30px" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="預算單位">
            <ItemTemplate>
                <asp:DropDownList ID="DDLdgBgtDepCode" runat="server" AutoPostBack="True" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="業務">
            <ItemTemplate>
                <asp:DropDownList ID="DDLdgBiz" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="計畫">
            <ItemTemplate>
                <asp:DropDownList ID="DDLdgPlan" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="用途別">
            <ItemTemplate>
                <asp:DropDownList ID="DDLdgOul" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="金額">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvMoney" runat="server" Width="90px" />
            </ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="摘要">
            <ItemTemplate>
                <asp:TextBox ID="TBdgAcvMemo" runat="server" />
            </ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
