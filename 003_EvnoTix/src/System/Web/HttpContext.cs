/*
 * Declares an empty internal System.Web.HttpContext with only a parameterless constructor.
 */
namespace System.Web
{
    class HttpContext
    {
        public HttpContext()
        {
        }
    }
}
