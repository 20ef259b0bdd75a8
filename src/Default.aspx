<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="Fennoren.WebForm1" %>
<%-- Language is C# because Debian's Mono has no Visual Basic page compiler (vbnc); this markup holds no code. --%>
<!DOCTYPE html>
<html>
<head>
    <title>Fennoren</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
