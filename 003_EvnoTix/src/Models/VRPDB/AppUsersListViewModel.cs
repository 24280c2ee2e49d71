using System.Collections.Generic;

namespace EvnoTix.Models.VRPDB
{
    public class AppUsersListViewModel
    {
        public WebApps WebApp { get; set; }
        public List<AppUser> Users { get; set; }
    }
}
