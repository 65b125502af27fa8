<%@ Page Inherits="BraleMex.Setup.SQLSetup" %>
<html>
<body>
<form runat="server">
<asp:Panel ID="InformationPanel" runat="server" Visible="false">
Administrator name: <asp:TextBox ID="AdminUsername" runat="server" /><br />
Password: <asp:TextBox ID="AdminPassword" runat="server" TextMode="Password" /><br />
E-mail: <asp:TextBox ID="AdminEmail" runat="server" /><br />
Forum title: <asp:TextBox ID="ForumTitle" runat="server" /><br />
Web site URL: <asp:TextBox ID="WebSiteURL" runat="server" /><br />
<asp:Button ID="InformationButton" runat="server" Text="Next" OnClick="SubmitInformation" />
</asp:Panel>
<asp:Panel ID="TemplatePanel" runat="server" Visible="false">
Choose a template:
<asp:Button ID="DefaultTemplate" runat="server" Text="Default" CommandArgument="Default" OnClick="SubmitTemplate" />
<asp:Button ID="ClassicTemplate" runat="server" Text="Classic" CommandArgument="Classic" OnClick="SubmitTemplate" />
</asp:Panel>
<asp:Panel ID="FinalOptionsPanel" runat="server" Visible="false">
Installation type: <asp:DropDownList ID="InstallationType" runat="server"><asp:ListItem>Full</asp:ListItem><asp:ListItem>Database only</asp:ListItem></asp:DropDownList><br />
Install all templates: <asp:DropDownList ID="InstallAllTemplates" runat="server"><asp:ListItem>Yes</asp:ListItem><asp:ListItem>No</asp:ListItem></asp:DropDownList><br />
Character encoding: <asp:DropDownList ID="CharacterEncoding" runat="server"><asp:ListItem>utf-8</asp:ListItem><asp:ListItem>iso-8859-1</asp:ListItem></asp:DropDownList>
</asp:Panel>
<asp:Panel ID="MessagePanel" runat="server" Visible="false"><asp:Label ID="Message" runat="server" /></asp:Panel>
</form>
</body>
</html>
