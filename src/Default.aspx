<%@ Page Title="Phonebook" CodeBehind="Default.aspx.vb" Inherits="Web_Phonebook._Default" AutoEventWireup="false" EnableEventValidation="false" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Phonebook</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="PnlSearech" runat="server">
            Name: <asp:TextBox ID="tbFirst" runat="server" />
            <asp:Button ID="btnSearch" runat="server" Text="Search" />
        </asp:Panel>
        <asp:Panel ID="pnlChkBoxes" runat="server">
            <asp:CheckBox ID="cbShowAll" runat="server" Text="Show all, also people without any number" />
            <asp:CheckBox ID="CheckBox1" runat="server" Text="Show e-mail instead of IP phone and mobile" />
        </asp:Panel>
        <asp:GridView ID="gvPerson" runat="server" AutoGenerateColumns="false"
            OnRowDataBound="gvPerson_RowDataBound" OnPageIndexChanging="gvPerson_PageIndexChanging" OnSorting="gvPerson_Sorting">
            <Columns>
                <asp:BoundField DataField="UserName" HeaderText="Name" SortExpression="UserName" />
                <asp:BoundField DataField="Telephone" HeaderText="Telephone" SortExpression="Telephone" />
                <asp:BoundField DataField="ipPhone" HeaderText="IP phone" SortExpression="ipPhone" />
                <asp:BoundField DataField="mobile" HeaderText="Mobile" SortExpression="mobile" />
                <asp:BoundField DataField="mail" HeaderText="E-mail" SortExpression="mail" />
            </Columns>
        </asp:GridView>
        <asp:Image ID="image1" runat="server" Visible="false" />
        <p><a href="About.aspx">About</a></p>
    </form>
</body>
</html>
