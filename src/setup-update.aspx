<%@ Page Inherits="BraleMex.Setup.Update" %>
<html>
<body>
<form runat="server">
<asp:Panel ID="SetupForm" runat="server" Visible="false">Upgrade your forum to version 3.2: <asp:Button ID="Submit" runat="server" Text="Submit" /></asp:Panel>
<asp:Panel ID="MessagePanel" runat="server" Visible="false"><asp:Label ID="Message" runat="server" /></asp:Panel>
</form>
</body>
</html>
