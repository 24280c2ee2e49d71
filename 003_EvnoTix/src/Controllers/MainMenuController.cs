/*
 * Serves login, the app menu, an app's list of users and the ending of a session. Login stores the
 * user name in the session and in Common.UserCode. Index, AppUsers and EndSession send any request
 * without that session value back to Login. Logout drops the session's licence rows through
 * UsersManager before it clears the session.
 */
using System.Linq;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using DrareRel;
using EvnoTix.Models;
using EvnoTix.Models.VRPDB;

namespace EvnoTix.Controllers
{
  /// <summary>
  /// Log in and out, the list of apps, and the sessions that hold an app's licences.
  /// </summary>
  public class MainMenuController : Controller
  {
    private readonly UsersManager _UsersManager;
    private readonly Apps _Apps;
    public MainMenuController(UsersManager usersManager, Apps apps)
    {
      this._UsersManager = usersManager;
      this._Apps = apps;
    }
    public IActionResult Login()
    {
      return View(new MainMenuMessage());
    }
    /// <summary>
    /// Any user name is let in, as RENROZOSignInManager.PasswordSignInAsync does; the password is
    /// not checked.
    /// </summary>
    [HttpPost]
    [ValidateAntiForgeryToken]
    public IActionResult Login(string userName)
    {
      if (string.IsNullOrWhiteSpace(userName))
        return View(new MainMenuMessage() { Message = "Enter your user name." });
      HttpContext.Session.SetString("UserName", userName);
      // Common.UserCode is a static member, so it holds whichever user logged in last, across all
      // sessions.
      Common.UserCode = userName;
      return RedirectToAction("Index");
    }
    public IActionResult Index()
    {
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login");
      ViewData["UserName"] = HttpContext.Session.GetString("UserName");
      return View(this._Apps.GetApps());
    }
    public IActionResult Logout()
    {
      // Runs before Clear and uses this session's id; the logout test expects the user's
      // WebAppsSessions row count to drop to zero.
      this._UsersManager.DeleteSession(HttpContext.Session.Id);
      HttpContext.Session.Clear();
      return RedirectToAction("Login");
    }
    public IActionResult AppUsers(int id)
    {
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login");
      ViewData["UserName"] = HttpContext.Session.GetString("UserName");
      var model = new AppUsersListViewModel()
      {
        WebApp = this._Apps.GetApps().FirstOrDefault(a => a.AppID == id),
        Users = this._UsersManager.GetCurrentUsersListForApp(id)
      };
      return View(model);
    }
    /// <summary>
    /// Ends one session's hold on the app's licence.
    /// </summary>
    [HttpPost]
    [ValidateAntiForgeryToken]
    public IActionResult EndSession(int id, string sessionId)
    {
      if (HttpContext.Session.GetString("UserName") == null) return RedirectToAction("Login");
      this._UsersManager.DeleteSession(id, sessionId);
      // The anonymous id becomes the route value, which gives /MainMenu/AppUsers/{id}.
      return RedirectToAction("AppUsers", new { id });
    }
  }
}
