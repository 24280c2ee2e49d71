using Microsoft.AspNetCore.Http;

namespace EvnoTix.RENROZO
{
    public class RENROZOLogin
    {
        public void CheckLogin(HttpContext currentContext)
        {
            string userName = currentContext.Session.GetString("UserName");
        }
    }
}
