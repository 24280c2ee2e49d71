using Microsoft.AspNetCore.Identity;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Options;
using Microsoft.Extensions.Logging;

namespace EvnoTix.Models
{
    public class ApplicationUser : IdentityUser
    {
        public string UserCode { get; set; }
    }
}
