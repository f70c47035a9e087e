<%@ Control AutoEventWireup="false" CodeBehind="UCActVisa1.ascx.vb" Inherits="UI.ActProdApply.Web.UCActVisa1" %>
<script type="text/javascript">
    // 結案(CBdgClose)：勾選時，將原動支餘額減去各請撥明細金額的差額填入調整金額；取消勾選時清空
    function GetAutoAdjMoney(objCB, intRow) {
        var strPre = objCB.name.substring(0, objCB.name.length - 'CBdgClose'.length);
        var objAcv = document.getElementsByName(strPre + 'TBdgAcvMoney')[0];
        var objAdj = document.getElementsByName(strPre + 'TBdgAdjustMoney')[0];
        if (!objAcv || !objAdj) return;
        if (!objCB.checked) { objAdj.value = ''; return; }
        var dblSum = 0, objInputs = document.getElementsByTagName('input');
        for (var i = 0; i < objInputs.length; i++) {
            var objTB = objInputs[i];
            if (objTB.name.indexOf(strPre) == 0 && /\$TBdlAcvMoney$/.test(objTB.name) && objTB.getAttribute('MyParentIndex') == String(intRow))
                dblSum += parseFloat(objTB.value.replace(/,/g, '')) || 0;
        }
        var dblAdj = (parseFloat(objAcv.value.replace(/,/g, '')) || 0) - dblSum;
        objAdj.value = dblAdj > 0 ? String(dblAdj) : '';
    }
</script>
<input id="savescrollpos" type="hidden" runat="server" />
經費單位 <asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" />
<asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="false">
    <SelectedItemStyle BackColor="#FFFFCC" />
    <Columns>
        <asp:ButtonColumn CommandName="Select" Text="選" />
        <asp:TemplateColumn HeaderText="動支明細">
            <ItemTemplate>
                <asp:Label ID="LBdgAcvNo" runat="server" Text="<%# Container.ItemIndex + 1 %>" />
                <asp:CheckBox ID="CBdgNextYearFlag" runat="server" Text="下年度" />
                年月 <asp:TextBox ID="TBdgBgtYear" runat="server" Columns="3" /><asp:TextBox ID="TBdgBgtMonth" runat="server" Columns="2" />
                <asp:TextBox ID="TBdgAccKindName" runat="server" Columns="6" />
                <asp:TextBox ID="TBdgBgtSourName" runat="server" Columns="6" />
                <asp:TextBox ID="TBdgAcvBgtDepName" runat="server" Columns="8" />
                <asp:TextBox ID="TBdgBizName" runat="server" Columns="10" />
                <asp:TextBox ID="TBdgPalnName" runat="server" Columns="14" />
                <asp:TextBox ID="TBdgOulName" runat="server" Columns="14" />
                <asp:TextBox ID="TBdgInspect" runat="server" Columns="6" />
                <asp:CheckBox ID="CBdgPrePayFlag" runat="server" Text="預付" />
                <br />
                餘額 <asp:TextBox ID="TBdgAcvMoney" runat="server" Columns="10" />
                調整 <asp:TextBox ID="TBdgAdjustMoney" runat="server" Columns="10" />
                <asp:CheckBox ID="CBdgClose" runat="server" Text="結案" />
                說明 <asp:TextBox ID="TBdgAcvMemo" runat="server" Columns="20" />
                <asp:Button ID="BtnSplit" runat="server" Text="分割" OnClick="BtnSplit_Click" CssClass="<%# Container.ItemIndex %>" />
                <asp:DataList ID="DataList1" runat="server" OnItemCreated="DataList1_ItemCreated" OnItemDataBound="DataList1_ItemDataBound">
                    <ItemTemplate>
                        <asp:Label ID="LBdlNo" runat="server" Text="<%# Container.ItemIndex + 1 %>" />
                        <asp:CheckBox ID="CBdlNextYearFlag" runat="server" />
                        <asp:TextBox ID="TBdlYear" runat="server" Columns="3" /><asp:TextBox ID="TBdlMonth" runat="server" Columns="2" />
                        <asp:DropDownList ID="DDLdlAccKind" runat="server" />
                        <asp:DropDownList ID="DDLdlBgtSour" runat="server" />
                        <asp:DropDownList ID="DDLdlAcvBgtDepName" runat="server" />
                        <asp:DropDownList ID="DLLdlBizName" runat="server" />
                        <asp:DropDownList ID="DDLdlPlanName" runat="server" />
                        <asp:DropDownList ID="DDLdlOulName" runat="server" />
                        <asp:DropDownList ID="DDLdlInspect" runat="server" />
                        金額 <asp:TextBox ID="TBdlAcvMoney" runat="server" Columns="10" />
                        說明 <asp:TextBox ID="TBdlAcvMemo" runat="server" Columns="20" />
                        <asp:CheckBox ID="CBdlPrePayFlag" runat="server" Text="預付" />
                        <asp:CheckBox ID="CBDel" runat="server" Text="刪除" />
                    </ItemTemplate>
                </asp:DataList>
            </ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
