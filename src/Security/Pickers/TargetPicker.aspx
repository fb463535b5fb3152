<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.TargetPicker" %>
<!DOCTYPE html>
<html>
<head>
    <title>Pick targets</title>
</head>
<body id="body" runat="server">
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" Text="Pick targets" /></h3>
        <asp:RadioButtonList ID="rblType" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
            <asp:ListItem Value="G" Selected="True">Groups</asp:ListItem>
            <asp:ListItem Value="U">Users</asp:ListItem>
        </asp:RadioButtonList>
        <p>
            Group <asp:DropDownList ID="cmbGroups" runat="server" AutoPostBack="true" Enabled="false" DataTextField="SecGroupName" DataValueField="SecGroupID" />
            Name <asp:DropDownList ID="cmbAlpha" runat="server" AutoPostBack="true" Enabled="false">
                <asp:ListItem Value="">All</asp:ListItem>
                <asp:ListItem Value="A">A</asp:ListItem>
                <asp:ListItem Value="B">B</asp:ListItem>
                <asp:ListItem Value="C">C</asp:ListItem>
                <asp:ListItem Value="D">D</asp:ListItem>
                <asp:ListItem Value="E">E</asp:ListItem>
                <asp:ListItem Value="F">F</asp:ListItem>
                <asp:ListItem Value="G">G</asp:ListItem>
                <asp:ListItem Value="H">H</asp:ListItem>
                <asp:ListItem Value="I">I</asp:ListItem>
                <asp:ListItem Value="J">J</asp:ListItem>
                <asp:ListItem Value="K">K</asp:ListItem>
                <asp:ListItem Value="L">L</asp:ListItem>
                <asp:ListItem Value="M">M</asp:ListItem>
                <asp:ListItem Value="N">N</asp:ListItem>
                <asp:ListItem Value="O">O</asp:ListItem>
                <asp:ListItem Value="P">P</asp:ListItem>
                <asp:ListItem Value="Q">Q</asp:ListItem>
                <asp:ListItem Value="R">R</asp:ListItem>
                <asp:ListItem Value="S">S</asp:ListItem>
                <asp:ListItem Value="T">T</asp:ListItem>
                <asp:ListItem Value="U">U</asp:ListItem>
                <asp:ListItem Value="V">V</asp:ListItem>
                <asp:ListItem Value="W">W</asp:ListItem>
                <asp:ListItem Value="X">X</asp:ListItem>
                <asp:ListItem Value="Y">Y</asp:ListItem>
                <asp:ListItem Value="Z">Z</asp:ListItem>
            </asp:DropDownList>
            <asp:LinkButton ID="lnkDefault" runat="server" Text="Save as default" />
        </p>
        <asp:Label ID="lblNoRecords" runat="server" Text="Nothing found." Visible="false" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" ShowHeader="false">
            <Columns>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:CheckBox ID="chk" runat="server" AutoPostBack="true" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <p><asp:TextBox ID="txtTarget" runat="server" TextMode="MultiLine" Rows="4" Columns="40" /></p>
        <p>
            <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
            <asp:Button ID="btnRevert" runat="server" Text="Revert" />
            <asp:Button ID="btnUpdate" runat="server" Text="Update" />
        </p>
    </form>
</body>
</html>
