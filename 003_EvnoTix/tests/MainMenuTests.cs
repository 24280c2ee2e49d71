/*
 * Drives the real host through the shared Web fixture with a client that keeps cookies and does
 * not follow redirects. Each test logs in, then checks pages, redirect Location headers and
 * WebAppsSessions rows. Licences are set in memory with License before a request to rpQuery.
 * StartWithoutVisibleAppsThrows sets the visibility of every app back to 1 when it ends.
 */
using System;
using System.Net;
using System.Threading.Tasks;
using DrareRel;
using EvnoTix;
using EvnoTix.Models;
using Microsoft.Extensions.DependencyInjection;
using Xunit;

[Collection("web")]
public class MainMenuTests
{
    readonly Web _web;
    /// <summary>
    /// Creating a client starts the fixture's host, so its startup has run before a test touches
    /// Common.
    /// </summary>
    public MainMenuTests(Web web) { _web = web; _web.Client(); }

    [Fact]
    public void StartWithoutVisibleAppsThrows()
    {
        // Hides every app in the shared database so that the startup of a fresh host fails.
        Common.SQLImmediate("update WebApps set isVisible = 0");
        try
        {
            using var web = new Web();
            // The host is built on the first client, so that is where the startup error surfaces.
            var e = Assert.ThrowsAny<Exception>(() => web.Client());
            Assert.Contains("Can not find applications.", e.ToString());
        }
        finally { Common.SQLImmediate("update WebApps set isVisible = 1"); }
    }

    [Fact]
    public void ProgramWithoutUrlThrows() =>
        Assert.Contains("command line argument", Assert.Throws<Exception>(() => Program.Main(new string[0])).Message);

    [Fact]
    public async Task LoginAndMainMenu()
    {
        var c = await _web.LoggedIn();
        Assert.Equal("demo", Common.UserCode);
        var page = await c.GetStringAsync("/");
        Assert.Contains("demo", page);
        Assert.Contains("href=\"/rpQuery/index\">rpQuery</a>", page);
        Assert.Contains("href=\"/rpBinPlacement/index\">rpBinPlacement</a>", page);
    }

    [Fact]
    public async Task EmptyUserNameShowsLoginAgain()
    {
        var c = _web.Client();
        // A blank name is rejected; the token comes from the login page itself.
        var r = await Web.Post(c, "/MainMenu/Login", "/MainMenu/Login", ("userName", " "));
        Assert.Contains("Enter your user name.", await r.Content.ReadAsStringAsync());
        // No session user was stored, so the menu redirects to Login.
        Assert.Equal("/MainMenu/Login", (await c.GetAsync("/")).Headers.Location?.ToString());
    }

    [Fact]
    public async Task LogoutEndsTheSessionRow()
    {
        // One day left and 100 licences, so opening rpQuery takes a licence and writes one session
        // row for user lo.
        _web.License("rpQuery", 1, 100);
        var c = await _web.LoggedIn("lo");
        await c.GetStringAsync("/rpQuery/index");
        Assert.Equal(1, Web.Count("select * from WebAppsSessions where Usercode = 'lo'"));
        Assert.Equal("/MainMenu/Login", (await c.GetAsync("/MainMenu/Logout")).Headers.Location?.ToString());
        Assert.Equal(0, Web.Count("select * from WebAppsSessions where Usercode = 'lo'"));
        Assert.Equal("/MainMenu/Login", (await c.GetAsync("/rpQuery/index")).Headers.Location?.ToString());
    }

    [Fact]
    public async Task ExpiredAppGoesToMainMenu()
    {
        // The licence expired a day ago, so the app sends the user back to the menu at /.
        _web.License("rpQuery", -1, 100);
        var c = await _web.LoggedIn();
        Assert.Equal("/", (await c.GetAsync("/rpQuery/index")).Headers.Location?.ToString());
    }

    [Theory]
    [InlineData(0, true)]
    [InlineData(100, false)]
    public async Task NoFreeLicenceShowsDialog(int licenses, bool dialog)
    {
        _web.License("rpQuery", 1, licenses);
        var page = await (await _web.LoggedIn()).GetStringAsync("/rpQuery/index");
        Assert.Equal(dialog, page.Contains("id=\"NoMoreLicenses\""));
    }

    [Fact]
    public async Task AppUsersAndEndingASession()
    {
        // Adds a session row for app 2 directly, so the AppUsers page lists it and EndSession can
        // delete it.
        Common.SQLImmediate("insert into WebAppsSessions (Appid, Usercode, sID, lastupdate) values (2, 'au', 'sid-au', getdate())");
        var c = await _web.LoggedIn();
        Assert.Contains("sid-au", await c.GetStringAsync("/MainMenu/AppUsers/2"));
        var r = await Web.Post(c, "/MainMenu/AppUsers/2", "/MainMenu/EndSession/2", ("sessionId", "sid-au"));
        Assert.Equal("/MainMenu/AppUsers/2", r.Headers.Location?.ToString());
        Assert.Equal(0, Web.Count("select * from WebAppsSessions where sID = 'sid-au'"));
    }

    [Fact]
    public async Task ErrorPageOutsideDevelopment()
    {
        _web.License("rpQuery", 1, 100);
        var c = await _web.LoggedIn();
        // QueryData fails on a post with no fields. Startup's exception handler runs because Web
        // sets Production, and the generic error page comes back with status 500.
        var r = await Web.Post(c, "/MainMenu/Login", "/rpQuery/QueryData");
        Assert.Equal(HttpStatusCode.InternalServerError, r.StatusCode);
        Assert.Contains("An error occurred while processing your request.", await r.Content.ReadAsStringAsync());
    }

    [Fact]
    public async Task ViewRenderServiceRendersAView()
    {
        // Renders the Error view outside any request; RequestId appears inside code tags.
        using var scope = _web.Services.CreateScope();
        var html = await scope.ServiceProvider.GetRequiredService<IViewRenderService>().RenderToStringAsync("Error", new ErrorViewModel { RequestId = "req-7" });
        Assert.Contains("<code>req-7</code>", html);
    }
}
