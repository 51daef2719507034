''' <summary>
''' One visitor of the running web client (./run.sh starts it): keeps the session cookie and
''' sends each postback with the page's hidden fields and the selected values of its lists.
''' </summary>
Public Class Browser
    Private Shared ReadOnly Root As New Uri("http://127.0.0.1:8080/")
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = Root}
    Public Response As HttpResponseMessage
    Public Page As String = ""

    Public Function Open(path As String) As String
        Return Keep(client.GetAsync(path).Result)
    End Function

    Public Function Post(path As String, form As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Return Keep(client.PostAsync(path, New FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Keep(answer As HttpResponseMessage) As String
        Response = answer
        Page = answer.Content.ReadAsStringAsync().Result
        Assert.True(answer.IsSuccessStatusCode, Page)
        Return Page
    End Function

    Public Sub SignIn(name As String, Optional application As String = "")
        Post(application & "SignIn.axd", {New KeyValuePair(Of String, String)("name", name)})
    End Sub

    ''' <summary>A postback of the page last shown, raised by target; fields are name, value pairs.</summary>
    Public Function PostBack(target As String, argument As String, ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Page, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(Page, "<select name=""([^""]*)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Match(m.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If Not chosen.Success Then chosen = Regex.Match(m.Groups(2).Value, "<option value=""([^""]*)""")
            If chosen.Success Then form(m.Groups(1).Value) = WebUtility.HtmlDecode(chosen.Groups(1).Value)
        Next
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim action = WebUtility.HtmlDecode(Regex.Match(Page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        Return Post(New Uri(Response.RequestMessage.RequestUri, action).ToString(), form)
    End Function

    ''' <summary>The card numbers that the shown grid lists, in order.</summary>
    Public Function Cards() As String
        Return String.Join(",", Regex.Matches(Page, "href='Default.aspx\?id=(\d+)'").Select(Function(m) m.Groups(1).Value))
    End Function

    ''' <summary>The text of the control with that id, or Nothing when the page does not show it.</summary>
    Public Function Shown(id As String) As String
        Dim m = Regex.Match(Page, "<span id=""" & id & """>([^<]*)<|name=""" & id & """ value=""([^""]*)""")
        If Not m.Success Then Return Nothing
        Return WebUtility.HtmlDecode(m.Groups(1).Value & m.Groups(2).Value)
    End Function
End Class
