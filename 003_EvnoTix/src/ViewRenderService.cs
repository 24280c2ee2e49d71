/*
 * Renders a Razor view to a string outside any incoming request. RenderToStringAsync builds a
 * throwaway HttpContext on the injected service provider, with empty route data and action
 * descriptor. It then finds the view by name, wraps the model in fresh view data and temp data,
 * renders into a StringWriter and returns that text.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Abstractions;
using Microsoft.AspNetCore.Mvc.Infrastructure;
using Microsoft.AspNetCore.Mvc.ModelBinding;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.Razor;
using Microsoft.AspNetCore.Mvc.ViewEngines;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.AspNetCore.Routing;
using System;
using System.IO;
using System.Threading.Tasks;

namespace EvnoTix
{
    public class ViewRenderService : IViewRenderService
    {
        private readonly IRazorViewEngine _razorViewEngine;
        private readonly ITempDataProvider _tempDataProvider;
        private readonly IServiceProvider _serviceProvider;

        public ViewRenderService(
            IRazorViewEngine razorViewEngine,
            ITempDataProvider tempDataProvider,
            IServiceProvider serviceProvider)
        {
            _razorViewEngine = razorViewEngine;
            _tempDataProvider = tempDataProvider;
            _serviceProvider = serviceProvider;
        }

        /// <summary>
        /// Renders view to string
        /// </summary>
        /// <param name="viewName">View name</param>
        /// <param name="model">Model</param>
        /// <returns></returns>
        public async Task<string> RenderToStringAsync(string viewName, object model)
        {
            // Services the view resolves come from the provider given to this scoped instance, not
            // from any live request.
            var httpContext = new DefaultHttpContext { RequestServices = _serviceProvider };
            var actionContext = new ActionContext(httpContext, new RouteData(), new ActionDescriptor());
            using (var sw = new StringWriter())
            {
                // Passing false as isMainPage treats the view as a partial, so _ViewStart files
                // and any layout they set are not applied.
                var viewResult = _razorViewEngine.FindView(actionContext, viewName, false);

                if (viewResult.View == null)
                {
                    // A name that matches no view fails fast with an ArgumentException naming the
                    // viewName parameter.
                    throw new ArgumentException($"{viewName} does not match any available view", nameof(viewName));
                }

                // A new dictionary on each call means no view data carries over between renders.
                var viewDictionary = new ViewDataDictionary(new EmptyModelMetadataProvider(), new ModelStateDictionary())
                {
                    Model = model
                };

                var viewContext = new ViewContext(
                    actionContext,
                    viewResult.View,
                    viewDictionary,
                    new TempDataDictionary(actionContext.HttpContext, _tempDataProvider),
                    sw,
                    new HtmlHelperOptions()
                );

                // The view writes into sw through the ViewContext, so the text is complete only
                // after this await.
                await viewResult.View.RenderAsync(viewContext);
                return sw.ToString();
            }
        }
    }
}
