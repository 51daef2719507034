/*
 * Drives the running page over HTTP. Each test signs in through SignIn.axd, and the shared
 * CookieContainer carries that session into later requests. It then posts list changes back to
 * Default.aspx and reads the grid's first column out of the returned HTML. Send stores every reply
 * in page, so Choose and Numbers work on the most recent response.
 */
using System.Net;
using System.Text.RegularExpressions;
using Xunit;

/// <summary>
/// The jobs of the C# page under /cs/ over HTTP on the sample data of stubs/SqlServer/sample.sql.
/// </summary>
public class PageTests
{
    readonly HttpClient client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() })
    {
        BaseAddress = new Uri("http://127.0.0.1:8080/cs/")
    };
    string page = "";

    string Send(Task<HttpResponseMessage> request)
    {
        HttpResponseMessage answer = request.Result;
        page = answer.Content.ReadAsStringAsync().Result;
        // The reply body is the failure message, so a server error page shows up in the test
        // output.
        Assert.True(answer.IsSuccessStatusCode, page);
        return page;
    }

    void SignIn(string name) =>
        Send(client.PostAsync("SignIn.axd", new FormUrlEncodedContent(new Dictionary<string, string> { ["name"] = name })));

    // A change of one list, posted with the page's hidden fields and the other lists' values.
    void Choose(string list, string value)
    {
        var form = new Dictionary<string, string>();
        // Hidden fields such as the view state are echoed back so the server accepts the post as
        // this page's postback; the pattern needs the attributes in the order name, id, value.
        foreach (Match m in Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
            form[m.Groups[1].Value] = WebUtility.HtmlDecode(m.Groups[2].Value);
        foreach (Match m in Regex.Matches(page, "<select name=\"([^\"]*)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
        {
            // A list sends its selected option, or its first one, as a browser would; a list with
            // no options sends an empty value.
            Match chosen = Regex.Match(m.Groups[2].Value, "<option selected=\"selected\" value=\"([^\"]*)\"");
            if (!chosen.Success) chosen = Regex.Match(m.Groups[2].Value, "<option value=\"([^\"]*)\"");
            form[m.Groups[1].Value] = WebUtility.HtmlDecode(chosen.Groups[1].Value);
        }
        // Naming the changed list in __EVENTTARGET makes the server raise that list's change
        // event.
        form["__EVENTTARGET"] = list;
        form[list] = value;
        Send(client.PostAsync("Default.aspx", new FormUrlEncodedContent(form)));
    }

    // The numbers (nmestonah) that the shown grid lists, in order.
    string Numbers() =>
        string.Join(",", Regex.Matches(page, "<tr>\\s*<td>([^<]*)</td>").Select(m => m.Groups[1].Value));

    [Fact]
    public void FirstPageShowsNoGrid()
    {
        Send(client.GetAsync("Default.aspx"));
        Assert.Contains("DropDownList1", page);
        // Before any register is chosen, no grid is rendered at all.
        Assert.DoesNotContain("GridView1", page);
    }

    [Theory]
    [InlineData("Иванов", "4,3,2,1", "4,1")]
    [InlineData("Петров", "2,1", "1")]
    [InlineData("Сидоров", "3,2,1", "1")]
    public void RegisterChangeListsItsRowsAndStatusFiltersThem(string name, string all, string underControl)
    {
        SignIn(name);
        Choose("DropDownList1", "Исходящие");
        Assert.Equal(all, Numbers());
        // The status filter is applied on top of the register chosen earlier, because Choose
        // carries DropDownList1's selected value forward. For Иванов, only 4 and 1 of the rows
        // 4,3,2,1 remain.
        Choose("DropDownList3", "На контроле");
        Assert.Equal(underControl, Numbers());
    }

    [Fact]
    public void WidestRightsFindTheUserInAListWithStraySpaces()
    {
        SignIn("Сидоров");
        Choose("DropDownList1", "Внутренние");
        Assert.Equal("4,3,2", Numbers());
        Choose("DropDownList1", "Входящие");
        Assert.Equal("14,12,11,10", Numbers());
    }
}
