using System.Diagnostics;
using Microsoft.AspNetCore.Mvc;
using EvnoTix.Models;

namespace EvnoTix.Controllers
{
  public class HomeController : Controller
  {
    /// <summary>
    /// Startup's UseExceptionHandler sends an unhandled exception here outside Development.
    /// </summary>
    [ResponseCache(Duration = 0, Location = ResponseCacheLocation.None, NoStore = true)]
    public IActionResult Error()
    {
      return View(new ErrorViewModel { RequestId = Activity.Current?.Id ?? HttpContext.TraceIdentifier });
    }
  }
}
