/*
 * Configures the ASP.NET Core application. ConfigureServices raises the form and model-binding
 * limits, sets up in-memory sessions and registers the data, user, render and licence services. It
 * then runs ConfigureDrareRel, which prepares the INI and requires visible WebApps rows. Configure
 * builds the request pipeline with session placed between routing and authorization, and routes by
 * default to MainMenu/Index.
 */
using System;
using System.IO;
using System.Linq;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.AspNetCore.Http.Features;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.AspNetCore.Mvc.Razor;
using DrareRel;
using EvnoTix.Data;
using EvnoTix.Services;

namespace EvnoTix
{
    public class Startup
    {
        public Startup(IConfiguration configuration)
        {
            Configuration = configuration;
        }

        public IConfiguration Configuration { get; }

        // This method gets called by the runtime. Use this method to add services to the container.
        public void ConfigureServices(IServiceCollection services)
        {
            services.Configure<FormOptions>(x =>
            {
                // Allows up to 10000 form values per request, far above the framework default of
                // 1024.
                x.ValueCountLimit = 10000;                
            });
            services.AddMvc(options => options.MaxModelBindingCollectionSize = 5000);
            services.AddControllersWithViews();
            services.AddDistributedMemoryCache();
            services.AddSession(options => { 
                // Twenty minutes of inactivity ends a session, the same span after which
                // UsersManager.DeleteSession purges WebAppsSessions rows.
                options.IdleTimeout = TimeSpan.FromMinutes(20); });

            services.AddTransient<EvnoTix.Data.RENROZOData>();
            services.AddTransient<IEmailSender, AuthMessageSender>();
            services.AddTransient<ISmsSender, AuthMessageSender>();
            services.AddTransient<ILoggerProvider, RENROZOLoggerProvider>();
            services.AddSingleton<WebAppsParams>();
            // As a singleton, Apps runs its WebApps load and licence checks once, on first
            // resolution, which comes after ConfigureDrareRel has run.
            services.AddSingleton<Apps>();
            services.AddTransient<UsersManager>();            

            // Should be added as scoped if we need to render views outside UI context. 
            // https://devblogs.microsoft.com/aspnet/asp-net-core-razor-view-rendering/
            services.AddScoped<IViewRenderService, ViewRenderService>();

            // Runs during service registration, so an exception here, including the one for no
            // visible apps, stops the host before it serves any request.
            ConfigureDrareRel();    
        }

        // This method gets called by the runtime. Use this method to configure the HTTP request pipeline.
        public void Configure(IApplicationBuilder app, IWebHostEnvironment env)
        {
            if (env.IsDevelopment())
            {
                app.UseDeveloperExceptionPage();
            }
            else
            {
                app.UseExceptionHandler("/Home/Error");
                // The default HSTS value is 30 days. You may want to change this for production scenarios, see https://aka.ms/aspnetcore-hsts.
                app.UseHsts();
            }
            app.UseHttpsRedirection();
            app.UseStaticFiles();

            app.UseRouting();
            // Session must come after routing and before the endpoints so that controllers can
            // read context.Session, as UsersManager does.
            app.UseSession();
            app.UseAuthorization();

            app.UseEndpoints(endpoints =>
            {
                endpoints.MapControllerRoute(
                    name: "default",
                    pattern: "{controller=MainMenu}/{action=Index}/{id?}");
            });
        }

        private void ConfigureDrareRel()
        {
            string iniPath = GetDrareRelINIfilePath();
            Common.CreateINIFromCentral(iniPath);
            
            var d = Common.SQLWithResults("select AppID, AppName from WebApps  with (nolock) Where isVisible = 1;");
            if (d == null || d.Rows.Count == 0)
            {
                throw new System.Exception("Can not find applications.");
            }
        }

        private string GetDrareRelINIfilePath()
        {
            // When the file exists under C:\POS, the parent-relative path is returned instead of
            // that path. Otherwise a copy in the working directory is preferred, and the C:\pos
            // path is the fallback even if that file does not exist.
            if (File.Exists(@"C://POS//RENROZO.INI"))
                return "..//RENROZO.INI";
            else if (File.Exists("RENROZO.INI"))
                return "RENROZO.INI";
            else
                return @"C:\pos\RENROZO.INI";
        }
    }
}
