/*
 * Runs the app's real host on an in-memory test server, configured by an RENROZO.INI that the
 * static constructor writes before any host exists. Tests share the fixture through the "web"
 * collection. The assembly attribute turns off parallel runs, since every test uses one database
 * and the static state in Common.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using DrareRel;
using EvnoTix;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Mvc.Testing;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>The real Program host and Startup on TestHost, outside Development, against the stand-in.</summary>
public class Web : WebApplicationFactory<Startup>
{
    static Web()
    {
        // SQLSERVER_STANDIN names the server; without it a local default is used.
        var server = Environment.GetEnvironmentVariable("SQLSERVER_STANDIN") ?? "127.0.0.1,1433";
        File.WriteAllText("RENROZO.INI", "[RENROZO]\r\nodbcdatabase=RENROZO\r\nodbcuserid=sa\r\nodbcpassword=sa\r\nserver=" + server +
            "\r\nstoreno=1\r\ncashregisterno=01\r\nConnectionTimeOut=30\r\n");
    }

    /// <summary>
    /// Program requires a URL argument, so one is passed even though the test server does not
    /// listen on it.
    /// </summary>
    protected override IHostBuilder CreateHostBuilder() => Program.CreateHostBuilder(new[] { "http://127.0.0.1:5003" });

    protected override void ConfigureWebHost(IWebHostBuilder builder) => builder.UseEnvironment("Production");

    /// <summary>Sets the decoded licence of an app on the Apps singleton, as the licence check reads it.</summary>
    public void License(string app, int days, int licenses)
    {
        // Changes the in-memory object that the Apps singleton returns, not the database. The
        // change stays for later tests on this fixture, so each test sets its own.
        var a = Services.GetRequiredService<Apps>().GetApps().First(x => x.AppName == app);
        a.ExpirationDateE = DateTime.Now.AddDays(days);
        a.Licenses = licenses;
    }

    /// <summary>
    /// Redirects are not followed, so tests can read the Location header.
    /// </summary>
    public HttpClient Client() => CreateClient(new WebApplicationFactoryClientOptions { AllowAutoRedirect = false });

    public async Task<HttpClient> LoggedIn(string user = "demo")
    {
        var c = Client();
        var r = await Post(c, "/MainMenu/Login", "/MainMenu/Login", ("userName", user));
        Assert.Equal("/", r.Headers.Location?.ToString());
        return c;
    }

    /// <summary>Posts a form with the antiforgery token of the page at tokenFrom.</summary>
    public static async Task<HttpResponseMessage> Post(HttpClient c, string tokenFrom, string url, params (string, string)[] fields)
    {
        var page = await c.GetStringAsync(tokenFrom);
        // The regex expects the hidden field's attributes in the order name, type, value; a miss
        // yields an empty token.
        var token = Regex.Match(page, "name=\"__RequestVerificationToken\" type=\"hidden\" value=\"([^\"]+)\"").Groups[1].Value;
        var form = fields.Select(f => new KeyValuePair<string, string>(f.Item1, f.Item2)).Append(new("__RequestVerificationToken", token));
        return await c.PostAsync(url, new FormUrlEncodedContent(form));
    }

    public static int Count(string sql) => Common.SQLWithResults(sql).Rows.Count;
}

[CollectionDefinition("web")]
public class WebCollection : ICollectionFixture<Web> { }
