/*
 * Turns a named view and its model into an HTML string.
 */
using System.Threading.Tasks;

namespace EvnoTix
{
    public interface IViewRenderService
    {
        Task<string> RenderToStringAsync(string viewName, object model);
    }
}
