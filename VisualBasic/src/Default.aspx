<%@ Page AutoEventWireup="true" Inherits="_Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Регистрация документов</title>
</head>
<body>
    <form id="form1" runat="server">
        <p><asp:Label ID="vers" runat="server" /></p>
        <asp:Panel ID="Panel1" runat="server"><a href="SignIn.axd">Войти</a></asp:Panel>
        <asp:Panel ID="Panel10" runat="server"><a href="Contact.aspx">Контакты</a></asp:Panel>
        <asp:Panel ID="Panel2" runat="server" Visible="false">
            <asp:DropDownList ID="DropDownList1" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList1_SelectedIndexChanged">
                <asp:ListItem>Входящие</asp:ListItem>
                <asp:ListItem>Исходящие</asp:ListItem>
                <asp:ListItem>Внутренние</asp:ListItem>
            </asp:DropDownList>
            <asp:DropDownList ID="DropDownList2" runat="server" AutoPostBack="true" DataSourceID="SqlDataSource4" DataTextField="naim" DataValueField="naim" OnSelectedIndexChanged="DropDownList2_SelectedIndexChanged" />
            <asp:SqlDataSource ID="SqlDataSource4" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" SelectCommand="SELECT naim FROM rekv ORDER BY nn" />
            <asp:DropDownList ID="DropDownList3" runat="server" AutoPostBack="true" OnSelectedIndexChanged="DropDownList3_SelectedIndexChanged">
                <asp:ListItem>Все</asp:ListItem>
                <asp:ListItem>Не исполненные</asp:ListItem>
                <asp:ListItem>На контроле</asp:ListItem>
                <asp:ListItem>Исполненные</asp:ListItem>
            </asp:DropDownList>
            <asp:Panel ID="Panel3" runat="server">
                <asp:TextBox ID="TextBox1" runat="server" />
                <asp:Button ID="Search" runat="server" Text="Найти" OnClick="SearchBase" />
            </asp:Panel>
            <asp:Button ID="Button1" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button2" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button3" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button4" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button5" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button6" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button7" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Button ID="Button8" runat="server" Visible="false" OnClick="OpenFile" />
            <asp:Panel ID="Panel4" runat="server" Visible="false">
                <h2>Входящий документ</h2>
                <table>
                    <tr><td>Номер</td><td><asp:Label ID="Nomervx" runat="server" /></td></tr>
                    <tr><td>Дата</td><td><asp:Label ID="Datvx" runat="server" /></td></tr>
                    <tr><td>Носитель</td><td><asp:Label ID="Nositvx" runat="server" /></td></tr>
                    <tr><td>Вид документа</td><td><asp:Label ID="Tipvx" runat="server" /></td></tr>
                    <tr><td>Отправитель</td><td><asp:Label ID="Otprvx" runat="server" /></td></tr>
                    <tr><td>Исходящий номер</td><td><asp:Label ID="Nishvx" runat="server" /></td></tr>
                    <tr><td>Исходящая дата</td><td><asp:Label ID="Datishvx" runat="server" /></td></tr>
                    <tr><td>Получатель</td><td><asp:Label ID="Polvx" runat="server" /></td></tr>
                    <tr><td>Доп. поле 5</td><td><asp:Label ID="Dop5vx" runat="server" /></td></tr>
                    <tr><td>Содержание</td><td><asp:Label ID="Temavx" runat="server" /></td></tr>
                    <tr><td>Доп. поле 6</td><td><asp:Label ID="Dop6vx" runat="server" /></td></tr>
                    <tr><td>Дата поступления</td><td><asp:Label ID="Dapovx" runat="server" /></td></tr>
                    <tr><td>Дата резолюции</td><td><asp:Label ID="Dresolvx" runat="server" /></td></tr>
                    <tr><td>Доп. поле 4</td><td><asp:Label ID="Dop4vx" runat="server" /></td></tr>
                    <tr><td>Наш исходящий номер</td><td><asp:Label ID="Nashinvx" runat="server" /></td></tr>
                    <tr><td>Наша исходящая дата</td><td><asp:Label ID="Nashdatvx" runat="server" /></td></tr>
                    <tr><td>Срок исполнения</td><td><asp:Label ID="Dkkvx" runat="server" /></td></tr>
                    <tr><td>На контроле</td><td><asp:Label ID="Ktrvx" runat="server" /></td></tr>
                    <tr><td>Периодичность</td><td><asp:Label ID="Periodvx" runat="server" /></td></tr>
                    <tr><td>Дата исполнения</td><td><asp:Label ID="Dsnkvx" runat="server" /></td></tr>
                    <tr><td>Отметка об исполнении</td><td><asp:Label ID="Otmetvx" runat="server" /></td></tr>
                    <tr><td>Местонахождение</td><td><asp:Label ID="Mestonahvx" runat="server" /></td></tr>
                    <tr><td>Доп. поле 1</td><td><asp:Label ID="Dop1vx" runat="server" /></td></tr>
                    <tr><td>Доп. поле 2</td><td><asp:Label ID="Dop2vx" runat="server" /></td></tr>
                    <tr><td>Доп. поле 3</td><td><asp:Label ID="Dop3vx" runat="server" /></td></tr>
                </table>
                <asp:Panel ID="Panel7" runat="server" Visible="false"><asp:Label ID="Label1" runat="server" /> <asp:Button ID="Button9" runat="server" OnClick="OpenFile" /></asp:Panel>
            </asp:Panel>
            <asp:Panel ID="Panel5" runat="server" Visible="false">
                <h2>Исходящий документ</h2>
                <table>
                    <tr><td>Номер</td><td><asp:Label ID="Nomeris" runat="server" /></td></tr>
                    <tr><td>Дата</td><td><asp:Label ID="Datis" runat="server" /></td></tr>
                    <tr><td>Номер входящего</td><td><asp:Label ID="Nomvxis" runat="server" /></td></tr>
                    <tr><td>Дата входящего</td><td><asp:Label ID="Datvxis" runat="server" /></td></tr>
                    <tr><td>Носитель</td><td><asp:Label ID="Nositis" runat="server" /></td></tr>
                    <tr><td>Вид документа</td><td><asp:Label ID="Tipis" runat="server" /></td></tr>
                    <tr><td>Получатели</td><td><asp:Label ID="Polis" runat="server" /></td></tr>
                    <tr><td>Входящий номер получателя</td><td><asp:Label ID="Nvxpolis" runat="server" /></td></tr>
                    <tr><td>Дата получения</td><td><asp:Label ID="Dpolis" runat="server" /></td></tr>
                    <tr><td>Отправил</td><td><asp:Label ID="Otpravis" runat="server" /></td></tr>
                    <tr><td>Исполнитель</td><td><asp:Label ID="Ispolis" runat="server" /></td></tr>
                    <tr><td>Наименование документа</td><td><asp:Label ID="Namdokis" runat="server" /></td></tr>
                    <tr><td>Содержание</td><td><asp:Label ID="Temais" runat="server" /></td></tr>
                    <tr><td>Местонахождение</td><td><asp:Label ID="Mestonahis" runat="server" /></td></tr>
                    <tr><td>Срок исполнения</td><td><asp:Label ID="Dskis" runat="server" /></td></tr>
                    <tr><td>На контроле</td><td><asp:Label ID="Konis" runat="server" /></td></tr>
                    <tr><td>Периодичность</td><td><asp:Label ID="Periodis" runat="server" /></td></tr>
                    <tr><td>Дата исполнения</td><td><asp:Label ID="Datispis" runat="server" /></td></tr>
                    <tr><td>Доп. поле 1</td><td><asp:Label ID="Dop1is" runat="server" /></td></tr>
                    <tr><td>Доп. поле 2</td><td><asp:Label ID="Dop2is" runat="server" /></td></tr>
                    <tr><td>Доп. поле 3</td><td><asp:Label ID="Dop3is" runat="server" /></td></tr>
                </table>
                <asp:Panel ID="Panel8" runat="server" Visible="false"><asp:Label ID="Label2" runat="server" /> <asp:Button ID="Button10" runat="server" OnClick="OpenFile" /></asp:Panel>
            </asp:Panel>
            <asp:Panel ID="Panel6" runat="server" Visible="false">
                <h2>Внутренний документ</h2>
                <table>
                    <tr><td>Номер</td><td><asp:Label ID="Nomervnu" runat="server" /></td></tr>
                    <tr><td>Дата</td><td><asp:Label ID="Datvnu" runat="server" /></td></tr>
                    <tr><td>Доп. номер</td><td><asp:Label ID="Dopnomvnu" runat="server" /></td></tr>
                    <tr><td>Вид документа</td><td><asp:Label ID="Tipvnu" runat="server" /></td></tr>
                    <tr><td>Получатель</td><td><asp:Label ID="Polvnu" runat="server" /></td></tr>
                    <tr><td>Рассылка</td><td><asp:Label ID="Rasprvnu" runat="server" /></td></tr>
                    <tr><td>Отправил</td><td><asp:Label ID="Otpravvn" runat="server" /></td></tr>
                    <tr><td>Исполнитель</td><td><asp:Label ID="Ispolvn" runat="server" /></td></tr>
                    <tr><td>Дата поступления</td><td><asp:Label ID="Dapovn" runat="server" /></td></tr>
                    <tr><td>Носитель</td><td><asp:Label ID="Nositvn" runat="server" /></td></tr>
                    <tr><td>Содержание</td><td><asp:Label ID="Temavn" runat="server" /></td></tr>
                    <tr><td>Местонахождение</td><td><asp:Label ID="Mestonahvn" runat="server" /></td></tr>
                    <tr><td>Срок исполнения</td><td><asp:Label ID="Dskvn" runat="server" /></td></tr>
                    <tr><td>На контроле</td><td><asp:Label ID="Konvn" runat="server" /></td></tr>
                    <tr><td>Периодичность</td><td><asp:Label ID="Periodvn" runat="server" /></td></tr>
                    <tr><td>Дата исполнения</td><td><asp:Label ID="Datispvn" runat="server" /></td></tr>
                    <tr><td>Доп. поле 1</td><td><asp:Label ID="Dop1vn" runat="server" /></td></tr>
                    <tr><td>Доп. поле 2</td><td><asp:Label ID="Dop2vn" runat="server" /></td></tr>
                    <tr><td>Доп. поле 3</td><td><asp:Label ID="Dop3vn" runat="server" /></td></tr>
                </table>
                <asp:Panel ID="Panel9" runat="server" Visible="false"><asp:Label ID="Label3" runat="server" /> <asp:Button ID="Button11" runat="server" OnClick="OpenFile" /></asp:Panel>
            </asp:Panel>
            <%-- Page_Load gives each grid its query; the one below lists nothing, for the signed-out page. --%>
            <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="5" OnSorted="GridSorted" OnPageIndexChanged="GridPaged">
                <Columns>
                    <asp:TemplateField HeaderText="Карточка"><ItemTemplate><a href='Default.aspx?id=<%# Eval("nom") %>'><%# Eval("nom") %></a></ItemTemplate></asp:TemplateField>
                    <asp:BoundField HeaderText="Номер" DataField="nmestonah" SortExpression="nmestonah" />
                    <asp:BoundField HeaderText="Дата" DataField="datt" SortExpression="datt" />
                    <asp:BoundField HeaderText="Содержание" DataField="tema" SortExpression="tema" />
                    <asp:BoundField HeaderText="Срок" DataField="dkk" SortExpression="dkk" />
                </Columns>
            </asp:GridView>
            <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" CancelSelectOnNullParameter="false" SelectCommand="SELECT * FROM [vx] WHERE 1 = 0">
                <SelectParameters>
                    <asp:SessionParameter Name="bassa" SessionField="baas" />
                    <asp:SessionParameter Name="uusa" SessionField="uus" ConvertEmptyStringToNull="false" />
                    <asp:SessionParameter Name="adda" SessionField="aad" ConvertEmptyStringToNull="false" />
                    <asp:SessionParameter Name="serch" SessionField="serr" ConvertEmptyStringToNull="false" DefaultValue="" />
                </SelectParameters>
            </asp:SqlDataSource>
            <asp:GridView ID="GridView2" runat="server" DataSourceID="SqlDataSource2" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="5" OnSorted="GridSorted" OnPageIndexChanged="GridPaged">
                <Columns>
                    <asp:TemplateField HeaderText="Карточка"><ItemTemplate><a href='Default.aspx?id=<%# Eval("nomis") %>'><%# Eval("nomis") %></a></ItemTemplate></asp:TemplateField>
                    <asp:BoundField HeaderText="Номер" DataField="nmestonah" SortExpression="nmestonah" />
                    <asp:BoundField HeaderText="Дата" DataField="datt" SortExpression="datt" />
                    <asp:BoundField HeaderText="Содержание" DataField="tema" SortExpression="tema" />
                    <asp:BoundField HeaderText="Срок" DataField="dsk" SortExpression="dsk" />
                </Columns>
            </asp:GridView>
            <asp:SqlDataSource ID="SqlDataSource2" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" CancelSelectOnNullParameter="false" SelectCommand="SELECT * FROM [is] WHERE 1 = 0">
                <SelectParameters>
                    <asp:SessionParameter Name="bassa" SessionField="baas" />
                    <asp:SessionParameter Name="uusa" SessionField="uus" ConvertEmptyStringToNull="false" />
                    <asp:SessionParameter Name="adda" SessionField="aad" ConvertEmptyStringToNull="false" />
                    <asp:SessionParameter Name="serch" SessionField="serr" ConvertEmptyStringToNull="false" DefaultValue="" />
                </SelectParameters>
            </asp:SqlDataSource>
            <asp:GridView ID="GridView3" runat="server" DataSourceID="SqlDataSource3" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="5" OnSorted="GridSorted" OnPageIndexChanged="GridPaged">
                <Columns>
                    <asp:TemplateField HeaderText="Карточка"><ItemTemplate><a href='Default.aspx?id=<%# Eval("nomis") %>'><%# Eval("nomis") %></a></ItemTemplate></asp:TemplateField>
                    <asp:BoundField HeaderText="Номер" DataField="nmestonah" SortExpression="nmestonah" />
                    <asp:BoundField HeaderText="Дата" DataField="datt" SortExpression="datt" />
                    <asp:BoundField HeaderText="Содержание" DataField="tema" SortExpression="tema" />
                    <asp:BoundField HeaderText="Срок" DataField="dsk" SortExpression="dsk" />
                </Columns>
            </asp:GridView>
            <asp:SqlDataSource ID="SqlDataSource3" runat="server" ConnectionString="<%$ ConnectionStrings:DefaultConnection %>" CancelSelectOnNullParameter="false" SelectCommand="SELECT * FROM [vnu] WHERE 1 = 0">
                <SelectParameters>
                    <asp:SessionParameter Name="bassa" SessionField="baas" />
                    <asp:SessionParameter Name="uusa" SessionField="uus" ConvertEmptyStringToNull="false" />
                    <asp:SessionParameter Name="adda" SessionField="aad" ConvertEmptyStringToNull="false" />
                    <asp:SessionParameter Name="serch" SessionField="serr" ConvertEmptyStringToNull="false" DefaultValue="" />
                </SelectParameters>
            </asp:SqlDataSource>
        </asp:Panel>
    </form>
</body>
</html>
