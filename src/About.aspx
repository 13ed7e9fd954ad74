<%@ Page Title="About" CodeBehind="About.aspx.vb" Inherits="Web_Phonebook.About" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>About</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>Web Phonebook searches the company directory by name and lists desk, IP and mobile numbers or e-mail, with each person's photo.</p>
        <p><a href="Default.aspx">Phonebook</a></p>
    </form>
</body>
</html>
