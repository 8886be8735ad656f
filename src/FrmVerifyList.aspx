<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmVerifyList.aspx.vb" Inherits="UI.AdminVerify.Web.FrmVerifyList" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>批次審核列表</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="Label2" runat="server" Text="審核日期" />
        <asp:TextBox ID="TBPassDate" runat="server" Width="80" /><ComponentArt:Calendar ID="UCBDate" runat="server" />
        <asp:Button ID="BtnSave" runat="server" Text="審核存檔" />
        <asp:Label ID="Label1" runat="server" Text="每頁筆數" />
        <asp:TextBox ID="TBPageQty" runat="server" Width="40" AutoPostBack="true" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" AllowPaging="true">
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:TemplateColumn HeaderText="選取">
                    <ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acmYear" HeaderText="年度" />
                <asp:BoundColumn DataField="acmNo" HeaderText="傳票序號" />
                <asp:BoundColumn DataField="acmNoPrv" HeaderText="原傳票序號" />
                <asp:BoundColumn DataField="acvNo" HeaderText="分錄" />
                <asp:BoundColumn DataField="acpPayYear" HeaderText="付款年度" />
                <asp:BoundColumn DataField="acpPayNo" HeaderText="付款序號" Visible="false" />
                <asp:BoundColumn DataField="acvSubNo" HeaderText="付款分錄" />
                <asp:BoundColumn DataField="acpPayNo1" HeaderText="付款序號1" Visible="false" />
                <asp:BoundColumn DataField="acvSubNo1" HeaderText="付款分錄1" />
                <asp:TemplateColumn HeaderText="字號">
                    <ItemTemplate><asp:Label ID="LBAcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="FullAcmWordNum" HeaderText="完整字號" />
                <asp:TemplateColumn HeaderText="預控">
                    <ItemTemplate><asp:Label ID="LBUnitPass" runat="server" Text='<%# Eval("acmUnitPassFlag") %>' ToolTip='<%# Eval("acmUnitPassUser") & "｜" & Eval("acmUnitPassDate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="秘書">
                    <ItemTemplate><asp:Label ID="LBSecPass" runat="server" Text='<%# Eval("AcmSecPassFlag") %>' ToolTip='<%# Eval("acmProdAssUser") & "｜" & Eval("acmProdAssDate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="會計">
                    <ItemTemplate><asp:Label ID="LBAccPass" runat="server" Text='<%# Eval("acmAccPassFlag") %>' ToolTip='<%# Eval("acmAccPassUser") & "｜" & Eval("acmAccPassDate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="付款">
                    <ItemTemplate><asp:Label ID="LBPayPass" runat="server" Text='<%# Eval("acpPassFlag") %>' ToolTip='<%# Eval("acpPassUser") & "｜" & Eval("acpPassDate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="付款筆數/出納">
                    <ItemTemplate><asp:Label ID="LBPCnt" runat="server" Text='<%# Eval("PCnt") %>' />/<asp:Label ID="LBCashTableCnt" runat="server" Text='<%# Eval("cashTableCnt") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="產品核銷">
                    <ItemTemplate><asp:Label ID="LBAcpProdVisaKind" runat="server" Text='<%# Eval("acpProdVisaKind") %>' Visible="false" /><asp:CheckBox ID="CBdgAcpProdVisaKind" runat="server" /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
                <asp:BoundColumn DataField="BgtDepName" HeaderText="預算單位" />
                <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
                <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
                <asp:BoundColumn DataField="acvMoney" HeaderText="金額" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
