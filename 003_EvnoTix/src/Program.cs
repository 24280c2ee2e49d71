/*
 * Starts the web host from one required command-line address. GetURL turns the address into a URL,
 * and that URL overwrites args[0] before UseUrls reads it back. Kestrel therefore listens there,
 * and the host also runs under the Windows service lifetime when it is started as a service.
 */
using System;
using System.Linq;
using Microsoft.AspNetCore;
using Microsoft.AspNetCore.Hosting;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Hosting;
namespace EvnoTix
{
    public class Program
    {
        public static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                throw new Exception("You must specify command line argument (i.e. 192.168.1.100:8080)");
            }

            // Replacing args[0] in place matters because CreateHostBuilder takes the listen URL
            // from args[0].
            args[0] = GetURL(args[0]);
            CreateHostBuilder(args).Build().Run();
        }


        private static string GetURL(string address)
        {
            bool httpsInUse = false;

            string portGlobal = "localhost:5000";

            if (address.Length < 1)
            {
                throw new Exception("You must specify command line argument (i.e. 192.168.1.100:8080)");
            }
            portGlobal = address;

            if (!portGlobal.Contains(":"))
            {
                portGlobal += ":5000";
            }

            if (portGlobal == "")
            {
                throw new Exception("You must set global set up variable WepAppIp (i.e. 192.168.1.100:8080)");
            }
            if (httpsInUse)
            {
                portGlobal = "https://" + portGlobal;
            }
            else
            {
                portGlobal = "http://" + portGlobal;
            }

            return portGlobal;

        }

        public static IHostBuilder CreateHostBuilder(string[] args) =>
            Host.CreateDefaultBuilder(args)
                .UseWindowsService()
                .ConfigureWebHostDefaults(webBuilder =>
                {
                    webBuilder.UseKestrel()
                    .UseStartup<Startup>()
                    .UseUrls(args[0])
                    .UseIISIntegration();
                });
    }
}
