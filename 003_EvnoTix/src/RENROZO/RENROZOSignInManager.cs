using System.Security.Cryptography;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Identity;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Options;
using Microsoft.Extensions.Logging;
using EvnoTix.Models;
using DrareRel;

namespace EvnoTix.RENROZO
{
    public class RENROZOSignInManager : SignInManager<ApplicationUser>
    {
        public RENROZOSignInManager(UserManager<ApplicationUser> userManager,
            IHttpContextAccessor contextAccessor,
            IUserClaimsPrincipalFactory<ApplicationUser> claimsFactory,
            IOptions<IdentityOptions> optionsAccessor,
            ILogger<SignInManager<ApplicationUser>> logger):
            base(userManager,contextAccessor,claimsFactory,optionsAccessor,logger,null,null)
        {

        }

        public override Task<SignInResult> CheckPasswordSignInAsync(ApplicationUser user, 
            string password, 
            bool lockoutOnFailure)
        {
            return Task.FromResult<SignInResult>(SignInResult.Success);

        }

        public override Task<SignInResult> ExternalLoginSignInAsync(string loginProvider, string providerKey, bool isPersistent, bool bypassTwoFactor)
        {
            return Task.FromResult<SignInResult>(SignInResult.Failed);

        }

        public override Task<SignInResult> ExternalLoginSignInAsync(string loginProvider, string providerKey, bool isPersistent)
        {
            return Task.FromResult<SignInResult>(SignInResult.Failed);
        }

        public override Task<SignInResult> PasswordSignInAsync(ApplicationUser user, string password, bool isPersistent, bool lockoutOnFailure)
        {
            return Task.FromResult<SignInResult>(SignInResult.Failed);
        }

        public override Task<SignInResult> PasswordSignInAsync(string userName, string password, bool isPersistent, bool lockoutOnFailure)
        {
            Common.UserCode = userName;
            return Task.FromResult<SignInResult>(SignInResult.Success);
        }

        public override Task<SignInResult> TwoFactorSignInAsync(string provider, string code, bool isPersistent, bool rememberClient)
        {
            return Task.FromResult<SignInResult>(SignInResult.Failed);
        }

        protected override Task<SignInResult> PreSignInCheck(ApplicationUser user)
        {
            return Task.FromResult<SignInResult>(SignInResult.Failed);
        }
    }
}
