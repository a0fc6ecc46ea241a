<%@ Page Language="C#" AutoEventWireup="false" Inherits="ArchiOffice.SignIn" %>
<%-- The start page: the plain stand-in for the product's sign-in (its code is ArchiOffice/SignIn.aspx.vb). --%>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Sign in</title>
    <style type="text/css">
        body { font-family: "Trebuchet MS", Arial, Helvetica, sans-serif; font-size: 13px; margin: 40px; }
        .box { border: 1px solid #96C440; padding: 20px 30px; width: 420px; }
        .message { color: #C00; }
    </style>
</head>
<body>
    <form id="form1" runat="server">
        <div class="box">
            <h2>Sign in</h2>
            <p>Choose your name:</p>
            <asp:RadioButtonList ID="lstUsers" runat="server" />
            <p><asp:Label ID="lblMessage" runat="server" CssClass="message" EnableViewState="false" /></p>
            <asp:Button ID="btnSignIn" runat="server" Text="Sign in" />
        </div>
    </form>
</body>
</html>
