<%@ Page Language="C#" AutoEventWireup="false" Inherits="Login" %>
<%-- Stand-in for the hospital system's sign-in, which is not part of this program: it only records a user code. --%>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="form1" runat="server">
        User code <input type="text" id="txtUserCode" runat="server" />
        <input type="submit" id="btnLogin" runat="server" value="Sign in" />
        <span id="lblError" runat="server"></span>
    </form>
</body>
</html>
