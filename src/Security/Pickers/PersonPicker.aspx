<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.PersonPicker" %>
<!DOCTYPE html>
<html>
<head>
    <title>Pick a person</title>
</head>
<body>
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" Text="Pick a person" /></h3>
        <p>
            Group <asp:DropDownList ID="cmbGroups" runat="server" AutoPostBack="true" DataTextField="SecGroupName" DataValueField="SecGroupID" />
            Name <asp:DropDownList ID="cmbAlpha" runat="server" AutoPostBack="true">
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
            Status <asp:DropDownList ID="ddlAccStatus" runat="server" AutoPostBack="true">
                <asp:ListItem Value="%">All</asp:ListItem>
                <asp:ListItem Value="A" Selected="True">Active</asp:ListItem>
                <asp:ListItem Value="D">Disabled</asp:ListItem>
                <asp:ListItem Value="E">External</asp:ListItem>
            </asp:DropDownList>
            <asp:LinkButton ID="lnkDefault" runat="server" Text="Save as default" />
        </p>
        <asp:Label ID="lblNoRecords" runat="server" Text="No people found." Visible="false" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" ShowHeader="false">
            <Columns>
                <asp:TemplateColumn>
                    <ItemTemplate><asp:LinkButton ID="lnkBtn" runat="server" CommandName="SelectBoarder" /></ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <p><asp:Button ID="btnCancel" runat="server" Text="Cancel" /></p>
    </form>
</body>
</html>
