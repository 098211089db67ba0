// Stands in for IIS Windows sign-in: challenges with HTTP Basic where a page answers 401 and makes the
// name given (DOMAIN\name) the request's user, as a Windows-style (Negotiate) identity. The password is
// not checked; the application's own access rules decide what the user may do.
using System;
using System.Security.Principal;
using System.Text;
using System.Web;

namespace SelraVik.Stubs.WebServer
{
    public class BasicSignInModule : IHttpModule
    {
        public void Init(HttpApplication application)
        {
            application.AuthenticateRequest += (sender, e) => SignIn(((HttpApplication)sender).Context);
            application.EndRequest += (sender, e) => Challenge(((HttpApplication)sender).Context);
        }

        static void SignIn(HttpContext context)
        {
            string header = context.Request.Headers["Authorization"];
            if (header == null || !header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) return;
            string pair;
            try { pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim())); }
            catch (FormatException) { return; }
            int colon = pair.IndexOf(':');
            string name = colon < 0 ? pair : pair.Substring(0, colon);
            if (name.Length == 0) return;
            context.User = new GenericPrincipal(new GenericIdentity(name, "Negotiate"), new string[0]);
        }

        static void Challenge(HttpContext context)
        {
            if (context.Response.StatusCode == 401)
                context.Response.AppendHeader("WWW-Authenticate", "Basic realm=\"" + context.Request.Url.Host + "\"");
        }

        public void Dispose() { }
    }
}
