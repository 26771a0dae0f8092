<%@ Page Language="C#" AutoEventWireup="false" Inherits="NS_Login" %>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="form1" runat="server">
        <h3>Nurse station sign-in</h3>
        <p>User name <input type="text" id="txtUserName" runat="server" /></p>
        <p>Password <input type="password" id="txtPassword" runat="server" /></p>
        <asp:Button ID="btnLogin" runat="server" Text="Sign in" />
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" />
    </form>
</body>
</html>
