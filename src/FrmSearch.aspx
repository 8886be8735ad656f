<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmSearch.aspx.vb" Inherits="UI.AdminVerify.Web.FrmSearch" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>批次審核查詢</title></head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>日期</td>
                <td><asp:TextBox ID="TBBDate" runat="server" Width="80" /><ComponentArt:Calendar ID="UCBDate" runat="server" />
                    ～ <asp:TextBox ID="TBEDate" runat="server" Width="80" /><ComponentArt:Calendar ID="UCEDate" runat="server" /></td>
                <td><asp:Label ID="Label2" runat="server" Text="會計科目" /></td>
                <td><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
                <td>預算來源</td>
                <td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td>
            </tr>
            <tr>
                <td>預算單位</td>
                <td><asp:DropDownList ID="DDLBgtDep" runat="server" AutoPostBack="true" /></td>
                <td>承辦單位</td>
                <td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
                <td>業務</td>
                <td><asp:DropDownList ID="DDLBizName" runat="server" /></td>
            </tr>
            <tr>
                <td>計畫</td>
                <td><asp:DropDownList ID="DDLPlan" runat="server" AutoPostBack="true" /></td>
                <td>用途別</td>
                <td><asp:DropDownList ID="DDLOul" runat="server" /></td>
                <td>字號</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td>
            </tr>
            <tr>
                <td>承辦人員</td>
                <td><asp:DropDownList ID="DDLStaffName" runat="server" /></td>
                <td>付款類別</td>
                <td><asp:DropDownList ID="DDLPayKind" runat="server">
                        <asp:ListItem Value="" Text="全部" /><asp:ListItem Value="0" Text="0 一般" /><asp:ListItem Value="1" Text="1 預付" />
                    </asp:DropDownList></td>
                <td>審核</td>
                <td><asp:DropDownList ID="DDLPassFlag" runat="server">
                        <asp:ListItem Value="" Text="全部" /><asp:ListItem Value="0" Text="未審核" /><asp:ListItem Value="1" Text="已審核" />
                    </asp:DropDownList></td>
            </tr>
            <tr>
                <td>階段</td>
                <td><asp:DropDownList ID="DDLVisaStage" runat="server">
                        <asp:ListItem Value="0" Text="傳票" /><asp:ListItem Value="11" Text="付款" /><asp:ListItem Value="5" Text="其他" />
                    </asp:DropDownList></td>
                <td>產品核銷</td>
                <td><asp:DropDownList ID="DDLProdVisaKind" runat="server">
                        <asp:ListItem Value="" Text="全部" /><asp:ListItem Value="0" Text="0 否" /><asp:ListItem Value="1" Text="1 是" />
                    </asp:DropDownList></td>
                <td>摘要</td>
                <td><asp:TextBox ID="TBMemo" runat="server" /> <asp:Button ID="BtnList" runat="server" Text="列表" /></td>
            </tr>
        </table>
    </form>
</body>
</html>
