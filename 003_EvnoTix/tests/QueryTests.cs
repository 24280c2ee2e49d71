/*
 * Runs each test for both rpQuery and rpBinPlacement against the sample queries. Open logs in as
 * demo with a day's licence and 100 seats. Tests read the rendered HTML with substring and regex
 * checks, follow links found in the page, and post forms with the page's antiforgery token.
 * Queries 90 and 91 are inserted only when missing, so reruns against the same database do not
 * fail.
 */
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using DrareRel;
using Xunit;

/// <summary>rpQuery and rpBinPlacement on the sample queries: 1 no parameters, 2 text and date, 3 temp table, 4 not allowed.</summary>
[Collection("web")]
public class QueryTests
{
    readonly Web _web;
    public QueryTests(Web web) { _web = web; }

    async Task<HttpClient> Open(string app)
    {
        _web.License(app, 1, 100);
        return await _web.LoggedIn();
    }

    [Theory]
    [InlineData("rpQuery")]
    [InlineData("rpBinPlacement")]
    public async Task ListLinksOnlyAllowedQueries(string app)
    {
        var c = await Open(app);
        var page = await c.GetStringAsync($"/{app}/index");
        // The name appears in the list but never as a link's text.
        Assert.Contains("Unit costs", page);
        Assert.DoesNotContain(">Unit costs</a>", page);
        // Follows the page's Apps link and expects the app list, which has an rpBinPlacement row.
        var link = Regex.Match(page, "href=\"([^\"]+)\">Apps</a>").Groups[1].Value;
        Assert.Contains(">rpBinPlacement</td>", await c.GetStringAsync(link));
    }

    [Theory]
    [InlineData("rpQuery")]
    [InlineData("rpBinPlacement")]
    public async Task QueryWithoutParametersAndDownloads(string app)
    {
        var c = await Open(app);
        var page = await c.GetStringAsync($"/{app}/QueryData?id=1");
        Assert.Contains("<table class=\"table-notbordered table-borderedv table-borderedh\">", page);
        Assert.Contains(">rpBinPlacement</td>", page);
        // Fetches each download link. Its extension picks the expected media type, and &amp; is
        // decoded because the href is HTML-encoded.
        foreach (Match m in Regex.Matches(page, "href=\"([^\"]+fileName=[^\"]+(csv|html))\""))
        {
            var r = await c.GetAsync(m.Groups[1].Value.Replace("&amp;", "&"));
            Assert.Equal(m.Groups[2].Value == "csv" ? "text/csv" : "text/html", r.Content.Headers.ContentType.MediaType);
            Assert.Contains("rpBinPlacement", await r.Content.ReadAsStringAsync());
        }
        Assert.Equal(2, Regex.Matches(page, "fileName=").Count);
    }

    [Theory]
    [InlineData("rpQuery")]
    [InlineData("rpBinPlacement")]
    public async Task QueryWithTextAndDateParameters(string app)
    {
        var c = await Open(app);
        var url = $"/{app}/QueryData?id=2";
        var page = await c.GetStringAsync(url);
        // The first parameter renders as a text input and the second as a date input. Both are
        // named by list index, so the post binds back to QueryParameters.
        Assert.Contains("type=\"text\" name=\"QueryParameters[0].Value\"", page);
        Assert.Contains("type=\"date\" name=\"QueryParameters[1].Value\"", page);
        Assert.Contains($"action=\"/{app}/QueryData\"", page);
        // Posts the UPC prefix 1000 and a date. 100000000011 has the prefix but must fail the
        // date, and 200000000010 lacks the prefix, so only 100000000028 shows.
        var r = await Web.Post(c, url, $"/{app}/QueryData",
            ("QueryParameters[0].QueryId", "2"), ("QueryParameters[0].Caption", "UPC starts with"), ("QueryParameters[0].Value", "1000"),
            ("QueryParameters[1].QueryId", "2"), ("QueryParameters[1].Caption", "Changed since"), ("QueryParameters[1].Value", "2026-03-01"));
        page = await r.Content.ReadAsStringAsync();
        Assert.Contains("100000000028", page);
        Assert.DoesNotContain("100000000011", page);
        Assert.DoesNotContain("200000000010", page);
        // The marker /^Employee type^/ stands outside quotes, so a SQL parameter takes its place;
        // the value MGR must select demo's row.
        Common.SQLImmediate("if not exists (select * from rpqueries where QueryID = 91) insert into rpqueries (QueryID, QueryName, Query, TempTable, AppendToQry, WebSuite) values (91, 'Users of a type', 'select usercode from rpusers where employeetype = /^Employee type^/', '', '', 1)");
        Common.SQLImmediate("if not exists (select * from QuerySecurity where queryid = 91) insert into QuerySecurity (usercode, queryid, Rights) values ('MGR', 91, 'A')");
        r = await Web.Post(c, $"/{app}/QueryData?id=91", $"/{app}/QueryData", ("QueryParameters[0].QueryId", "91"), ("QueryParameters[0].Caption", "Employee type"), ("QueryParameters[0].Value", "MGR"));
        Assert.Contains(">demo</td>", await r.Content.ReadAsStringAsync());
    }

    [Theory]
    [InlineData("rpQuery")]
    [InlineData("rpBinPlacement")]
    public async Task TempTableQuery(string app)
    {
        var page = await (await Open(app)).GetStringAsync($"/{app}/QueryData?id=3");
        // [^$]* spans anything but a dollar sign, so the three UPCs must appear in the page in
        // this order.
        Assert.Matches("100000000011[^$]*100000000028[^$]*200000000010", page);
    }

    [Theory]
    [InlineData("rpQuery")]
    [InlineData("rpBinPlacement")]
    public async Task FailingQueryShowsError(string app)
    {
        // A query that names a missing column, granted like query 91, must render an error message
        // instead of failing the request.
        Common.SQLImmediate("if not exists (select * from rpqueries where QueryID = 90) insert into rpqueries (QueryID, QueryName, Query, TempTable, AppendToQry, WebSuite) values (90, 'Broken', 'select nosuchcolumn from rpiv', '', '', 1)");
        Common.SQLImmediate("if not exists (select * from QuerySecurity where queryid = 90) insert into QuerySecurity (usercode, queryid, Rights) values ('MGR', 90, 'A')");
        var page = await (await Open(app)).GetStringAsync($"/{app}/QueryData?id=90");
        Assert.Contains("Query 90 executed with errors", page);
    }

    [Theory]
    [InlineData("rpQuery")]
    [InlineData("rpBinPlacement")]
    public async Task QueryNotAllowedGoesBackToList(string app)
    {
        // Query 4 is not allowed, so the request is redirected to a path under the app.
        var r = await (await Open(app)).GetAsync($"/{app}/QueryData?id=4");
        Assert.StartsWith($"/{app}", r.Headers.Location?.ToString());
    }
}
