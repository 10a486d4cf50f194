/*
 * Declares an API controller class that has no actions or members of its own.
 */
using MideVik;
using System.Web;
using System.Web.Http;

namespace SydeRio.Controllers
{
    public class ExamClientController : ApiController
    {
    }
}
