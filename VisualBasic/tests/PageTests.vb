''' <summary>
''' The jobs of the Visual Basic page over HTTP on the sample data of stubs/SqlServer/sample.sql:
''' Иванов sees the whole organisation, Петров what names him or his unit in pop1 to pop5,
''' Сидоров also the lists and person columns, Козлов has no internal register, Гость (not in login9) none.
''' </summary>
Public Class PageTests

    ''' <summary>
    ''' Builds a fresh Browser and signs it in under the given name, so each test starts from its
    ''' own session instead of sharing one.
    ''' </summary>
    Private Shared Function SignedIn(name As String) As Browser
        Dim visitor As New Browser()
        visitor.SignIn(name)
        Return visitor
    End Function

    <Fact>
    Public Sub SignedOutPageOffersTheSignIn()
        ' A Browser that never calls SignIn is the signed-out visitor, who must get the SignIn.axd
        ' link and no GridView1.
        Dim visitor As New Browser()
        visitor.Open("Default.aspx")
        Assert.Contains("Вход не выполнен", visitor.Page)
        Assert.Contains("href=""SignIn.axd""", visitor.Page)
        Assert.DoesNotContain("GridView1", visitor.Page)
    End Sub

    ''' <summary>
    ''' Each row pairs a user with the card ids expected on the first page, in the order Cards
    ''' returns them.
    ''' </summary>
    <Theory>
    <InlineData("Иванов", "6,5,4,3,2")>
    <InlineData("Петров", "2,1")>
    <InlineData("Сидоров", "4,3,2")>
    Public Sub FirstListFollowsTheRights(name As String, cards As String)
        Dim visitor = SignedIn(name)
        Assert.Contains("Пользователь " & name, visitor.Page)
        Assert.Equal(cards, visitor.Cards())
    End Sub

    <Fact>
    Public Sub UserWithoutARegisterCannotPickItAndStartsInTheBaseOfHisUnit()
        Dim visitor = SignedIn("Козлов")
        ' Козлов sees only card 7, and the register list lacks Внутренние, as the class summary
        ' gives for a user without an internal register.
        Assert.Equal("7", visitor.Cards())
        Assert.Contains("<option value=""Исходящие"">", visitor.Page)
        Assert.DoesNotContain("Внутренние", visitor.Page)
        Dim guest = SignedIn("Гость")
        Assert.Contains("Пользователь Гость", guest.Page)
        ' Гость is greeted by name yet gets an empty list, and opening card 1 shows no Temavx
        ' field.
        Assert.Equal("", guest.Cards())
        guest.Open("Default.aspx?id=1")
        Assert.Null(guest.Shown("Temavx"))
    End Sub

    <Fact>
    Public Sub RegisterChangeListsThatRegister()
        Dim visitor = SignedIn("Петров")
        ' The first two PostBack arguments carry the event target and argument, as the GridView1
        ' Page$2 calls below show, and the rest are field name and value pairs; for Петров both
        ' registers list 2,1, and the internal one is told apart by its subject text.
        visitor.PostBack("DropDownList1", "", "DropDownList1", "Исходящие")
        Assert.Equal("2,1", visitor.Cards())
        visitor.PostBack("DropDownList1", "", "DropDownList1", "Внутренние")
        Assert.Equal("2,1", visitor.Cards())
        Assert.Contains("О режиме работы", visitor.Page)
    End Sub

    <Fact>
    Public Sub OrganisationChangeListsItsDocumentsAndIsKept()
        Dim visitor = SignedIn("Иванов")
        ' After the switch to АО Василёк, a plain reopen of Default.aspx still lists card 7, so
        ' the choice outlives the postback that made it.
        visitor.PostBack("DropDownList2", "", "DropDownList2", "АО Василёк")
        Assert.Equal("7", visitor.Cards())
        visitor.Open("Default.aspx")
        Assert.Equal("7", visitor.Cards())
    End Sub

    <Theory>
    <InlineData("Иванов", "Не исполненные", "6,5,3,1")>
    <InlineData("Иванов", "На контроле", "4,1")>
    <InlineData("Иванов", "Исполненные", "4,2")>
    <InlineData("Петров", "Исполненные", "2")>
    <InlineData("Сидоров", "Не исполненные", "3")>
    Public Sub StatusFiltersTheList(name As String, status As String, cards As String)
        Dim visitor = SignedIn(name)
        ' Going back to Все must give exactly what a fresh sign-in of the same user shows, so the
        ' filter leaves nothing behind.
        visitor.PostBack("DropDownList3", "", "DropDownList3", status)
        Assert.Equal(cards, visitor.Cards())
        visitor.PostBack("DropDownList3", "", "DropDownList3", "Все")
        Assert.Equal(SignedIn(name).Cards(), visitor.Cards())
    End Sub

    <Fact>
    Public Sub SearchFindsTheWordAndAnEmptySearchListsAll()
        Dim visitor = SignedIn("Иванов")
        ' Search is posted as a Найти click with TextBox1's value, and an empty box restores
        ' Иванов's full first list.
        visitor.PostBack("", "", "TextBox1", "АУДИТ", "Search", "Найти")
        Assert.Equal("4", visitor.Cards())
        visitor.PostBack("", "", "TextBox1", "", "Search", "Найти")
        Assert.Equal("6,5,4,3,2", visitor.Cards())
    End Sub

    <Fact>
    Public Sub CardOpensOnlyWhereTheUserIsNamed()
        Dim visitor = SignedIn("Петров")
        ' Card 1 names Петров, so its fields show and the list below stays 2,1, while card 5 does
        ' not, so Temavx is absent.
        visitor.Open("Default.aspx?id=1")
        Assert.Equal("О графике отпусков", visitor.Shown("Temavx"))
        Assert.Equal("Да", visitor.Shown("Ktrvx"))
        Assert.Equal("2,1", visitor.Cards())
        visitor.Open("Default.aspx?id=5")
        Assert.Null(visitor.Shown("Temavx"))
    End Sub

    <Theory>
    <InlineData("Входящие", "?if=1", "Button8", "vx-scan.txt")>
    <InlineData("Входящие", "?ip=1", "Button3", "vx-annex.txt")>
    <InlineData("Входящие", "?ig=1", "Button5", "vx-reply.txt")>
    <InlineData("Исходящие", "?if=1", "Button1", "is-scan.txt")>
    <InlineData("Внутренние", "?ig=1", "Button7", "vnu-reply.txt")>
    Public Sub FileLinkShowsItsButtonAndTheClickSendsTheFile(register As String, link As String, button As String, file As String)
        Dim visitor = SignedIn("Петров")
        ' Входящие is the starting register, so only the other registers need a DropDownList1
        ' postback before the link opens.
        If register <> "Входящие" Then visitor.PostBack("DropDownList1", "", "DropDownList1", register)
        visitor.Open("Default.aspx" & link)
        Dim caption = visitor.Shown(button)
        Assert.Equal("Открыть файл stubs/files/" & file, caption)
        ' Posting the button with its own caption as value starts the download, and the response
        ' carries the file name and a body that begins with the sample text.
        visitor.PostBack("", "", button, caption)
        Assert.Equal(file, visitor.Response.Content.Headers.ContentDisposition.FileName)
        Assert.StartsWith("Sample file " & file.Replace(".txt", ""), visitor.Page)
    End Sub

    <Fact>
    Public Sub FileOfADocumentTheUserMayNotSeeHasNoButton()
        Dim visitor = SignedIn("Петров")
        ' Document 2's scan link gives Петров no Button8, unlike ?if=1 above.
        visitor.Open("Default.aspx?if=2")
        Assert.Null(visitor.Shown("Button8"))
    End Sub

    <Fact>
    Public Sub SortAndPageAreKeptAfterACard()
        Dim visitor = SignedIn("Иванов")
        ' Page 2 in the default order holds card 1 alone. Sorting by tema gives 5,2,1,4,6, and
        ' opening card 5 keeps it. Sorting by nmm and paging shows 6, and opening card 6 stays on
        ' that page.
        visitor.PostBack("GridView1", "Page$2")
        Assert.Equal("1", visitor.Cards())
        visitor.PostBack("GridView1", "Sort$tema")
        Assert.Equal("5,2,1,4,6", visitor.Cards())
        visitor.Open("Default.aspx?id=5")
        Assert.Equal("5,2,1,4,6", visitor.Cards())
        visitor.PostBack("GridView1", "Sort$nmm")
        Assert.Equal("1,2,3,4,5", visitor.Cards())
        visitor.PostBack("GridView1", "Page$2")
        Assert.Equal("6", visitor.Cards())
        visitor.Open("Default.aspx?id=6")
        Assert.Equal("Сверка взносов", visitor.Shown("Temavx"))
        Assert.Equal("6", visitor.Cards())
    End Sub

    <Fact>
    Public Sub ContactPageOpens()
        ' Here Open's return value is the page text, so the heading is checked without signing in.
        Assert.Contains("<h1>Контакты</h1>", New Browser().Open("Contact.aspx"))
    End Sub
End Class
