<%@ Page AutoEventWireup="true" Inherits="_Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Регистрация документов</title>
</head>
<body>
    <form id="form1" runat="server">
        <p><a href="SignIn.axd">Войти</a></p>
        <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged">
            <asp:ListItem>Входящие</asp:ListItem>
            <asp:ListItem>Исходящие</asp:ListItem>
            <asp:ListItem>Внутренние</asp:ListItem>
        </asp:DropDownList>
        <asp:DropDownList ID="DropDownList2" runat="server" DataSourceID="SqlDataSource4" DataTextField="naim" DataValueField="naim" />
        <asp:SqlDataSource ID="SqlDataSource4" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" SelectCommand="SELECT naim FROM rekv ORDER BY nn" />
        <asp:DropDownList ID="DropDownList3" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList3_SelectedIndexChanged">
            <asp:ListItem>Все</asp:ListItem>
            <asp:ListItem>Не исполненные</asp:ListItem>
            <asp:ListItem>На контроле</asp:ListItem>
            <asp:ListItem>Исполненные</asp:ListItem>
        </asp:DropDownList>
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" Visible="false">
            <Columns>
                <asp:BoundField HeaderText="Номер" DataField="nmestonah" />
                <asp:BoundField HeaderText="Дата" DataField="datt" />
                <asp:BoundField HeaderText="Содержание" DataField="tema" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" CancelSelectOnNullParameter="false">
            <SelectParameters>
                <asp:SessionParameter Name="bassa" SessionField="baas" />
                <asp:SessionParameter Name="uusa" SessionField="usverr" ConvertEmptyStringToNull="false" />
                <asp:SessionParameter Name="adda" SessionField="aad" ConvertEmptyStringToNull="false" />
                <asp:SessionParameter Name="serch" SessionField="serr" ConvertEmptyStringToNull="false" DefaultValue="" />
            </SelectParameters>
        </asp:SqlDataSource>
        <asp:GridView ID="GridView2" runat="server" DataSourceID="SqlDataSource2" AutoGenerateColumns="false" Visible="false">
            <Columns>
                <asp:BoundField HeaderText="Номер" DataField="nmestonah" />
                <asp:BoundField HeaderText="Дата" DataField="datt" />
                <asp:BoundField HeaderText="Содержание" DataField="tema" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource2" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" CancelSelectOnNullParameter="false">
            <SelectParameters>
                <asp:SessionParameter Name="bassa" SessionField="baas" />
                <asp:SessionParameter Name="uusa" SessionField="usverr" ConvertEmptyStringToNull="false" />
                <asp:SessionParameter Name="adda" SessionField="aad" ConvertEmptyStringToNull="false" />
                <asp:SessionParameter Name="serch" SessionField="serr" ConvertEmptyStringToNull="false" DefaultValue="" />
            </SelectParameters>
        </asp:SqlDataSource>
        <asp:GridView ID="GridView3" runat="server" DataSourceID="SqlDataSource3" AutoGenerateColumns="false" Visible="false">
            <Columns>
                <asp:BoundField HeaderText="Номер" DataField="nmestonah" />
                <asp:BoundField HeaderText="Дата" DataField="datt" />
                <asp:BoundField HeaderText="Содержание" DataField="tema" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource3" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" CancelSelectOnNullParameter="false">
            <SelectParameters>
                <asp:SessionParameter Name="bassa" SessionField="baas" />
                <asp:SessionParameter Name="uusa" SessionField="usverr" ConvertEmptyStringToNull="false" />
                <asp:SessionParameter Name="adda" SessionField="aad" ConvertEmptyStringToNull="false" />
                <asp:SessionParameter Name="serch" SessionField="serr" ConvertEmptyStringToNull="false" DefaultValue="" />
            </SelectParameters>
        </asp:SqlDataSource>
        <asp:Panel ID="Panel3" runat="server" />
        <asp:Panel ID="Panel4" runat="server" Visible="false" />
        <asp:Panel ID="Panel5" runat="server" Visible="false" />
        <asp:Panel ID="Panel6" runat="server" Visible="false" />
    </form>
</body>
</html>
