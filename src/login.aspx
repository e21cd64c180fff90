<%@ Page AutoEventWireup="false" Inherits="login" %>
<html>
<head><title>Log In</title></head>
<body>
<form id="Form1" runat="server">
<input id="txtShop" type="text" runat="server" readonly="readonly" />
<input id="shopid" type="hidden" runat="server" />
<div id="showLogin" runat="server">
User <input id="txtUsr" type="text" runat="server" /><br />
Password <input id="txtPwd" type="password" runat="server" /><br />
Language <asp:DropDownList ID="ddlLanguage" runat="server" /><br />
<asp:CheckBox ID="chkPersist" runat="server" Text="Remember me" /><br />
<asp:Button ID="btnLogIn" runat="server" Text="Log In" />
</div>
<span id="outMessage" runat="server"></span>
<div id="RegisterText" runat="server"></div>
</form>
</body>
</html>
