// STAND-IN for the organisation's sign-in, which is not part of these files. It checks no
// password: GET shows a form that asks for a user name; a POST with a name sets Session("identy")
// = "Yes" and Session("usverr") = the name, which the pages read, and redirects to Default.aspx.
// Each web application registers it in its Web.config as SignIn.axd.
using System.Web;
using System.Web.SessionState;

namespace SignIn
{
    public class Handler : IHttpHandler, IRequiresSessionState
    {
        public bool IsReusable => true;

        public void ProcessRequest(HttpContext context)
        {
            string name = (context.Request.Form["name"] ?? "").Trim();
            if (context.Request.HttpMethod == "POST" && name.Length > 0)
            {
                context.Session["identy"] = "Yes";
                context.Session["usverr"] = name;
                context.Response.Redirect("Default.aspx");
                return;
            }
            context.Response.ContentType = "text/html";
            context.Response.Charset = "utf-8";
            context.Response.Write("<!DOCTYPE html><html><head><meta charset=\"utf-8\"><title>Вход</title></head><body>"
                + "<form method=\"post\"><label>Пользователь <input name=\"name\" autofocus></label> "
                + "<input type=\"submit\" value=\"Войти\"></form></body></html>");
        }
    }
}
