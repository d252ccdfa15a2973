<%@ Page AutoEventWireup="false" Inherits="upgrades_auth_ad" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Logon</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
    <form id="form1" runat="server" defaultbutton="LogonButton">
        <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
        <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
        <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
            <script type="text/javascript">
                function clickLogonButton2() { __doPostBack('LogonButton2', ''); }
            </script>
        </telerik:RadCodeBlock>
        <img id="Logo" runat="server" alt="" src="data:image/gif;base64,R0lGODlhAQABAAAAACwAAAAAAQABAAACAkQBADs=" />
        <h3><asp:Label ID="DialogTitleLabel" runat="server" Text="Logon" /></h3>
        <div id="ShowDomains" runat="server"><telerik:RadSearchBox ID="UserID" runat="server" /></div>
        <div id="HideDomains" runat="server"><asp:TextBox ID="UserID2" runat="server" /></div>
        <asp:TextBox ID="Password" runat="server" TextMode="Password" />
        <asp:UpdatePanel ID="EnterPanel" runat="server"><ContentTemplate>
            <asp:LinkButton ID="LogonButton" runat="server" style="display:none" />
        </ContentTemplate></asp:UpdatePanel>
        <asp:LinkButton ID="LogonButton2" runat="server" Text="Logon" />
        <p><asp:Label ID="StatusLabel" runat="server" /></p>
    </form>
</body>
</html>
