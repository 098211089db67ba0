// Stands in for ELMAH (Error Logging Modules and Handlers), not served by any package registry.
// Only the members the project calls: ErrorSignal (raise an exception to the error log), Error,
// ErrorLog with an in-memory default log, ErrorLogPageFactory (the page listing logged errors)
// and the error filter configuration types.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using Elmah.Assertions;

namespace Elmah
{
    /// <summary>An error as logged: the exception and what the request showed at the time.</summary>
    [Serializable]
    public class Error
    {
        public Error(Exception e) : this(e, null) { }

        public Error(Exception e, HttpContext context)
        {
            if (e == null) throw new ArgumentNullException("e");
            Exception = e;
            Type = e.GetType().FullName;
            Message = e.Message;
            Detail = e.ToString();
            Time = DateTime.Now;
            if (context != null)
            {
                var user = context.User;
                if (user != null && user.Identity != null) User = user.Identity.Name;
                Url = context.Request.RawUrl;
            }
        }

        [NonSerialized] private Exception _exception;
        public Exception Exception { get { return _exception; } private set { _exception = value; } }
        public string Type { get; private set; }
        public string Message { get; private set; }
        public string Detail { get; private set; }
        public string User { get; private set; }
        public string Url { get; private set; }
        public DateTime Time { get; private set; }
    }

    public class ErrorLogEntry
    {
        public ErrorLogEntry(ErrorLog log, string id, Error error) { Log = log; Id = id; Error = error; }
        public ErrorLog Log { get; private set; }
        public string Id { get; private set; }
        public Error Error { get; private set; }
    }

    /// <summary>Where errors are kept. The default log keeps them in memory, as ELMAH does without configuration.</summary>
    public abstract class ErrorLog
    {
        private static readonly ErrorLog _default = new MemoryErrorLog();

        public abstract string Log(Error error);
        public abstract ErrorLogEntry GetError(string id);
        /// <summary>Adds one page of entries, newest first, to errorEntryList and returns the total count.</summary>
        public abstract int GetErrors(int pageIndex, int pageSize, IList errorEntryList);

        public static ErrorLog GetDefault(HttpContext context) { return _default; }
    }

    /// <summary>Keeps the newest errors (at most Size) in memory, shared by the whole application.</summary>
    public sealed class MemoryErrorLog : ErrorLog
    {
        public const int Size = 500;
        private readonly List<ErrorLogEntry> _entries = new List<ErrorLogEntry>();

        public override string Log(Error error)
        {
            if (error == null) throw new ArgumentNullException("error");
            var id = Guid.NewGuid().ToString();
            lock (_entries)
            {
                _entries.Add(new ErrorLogEntry(this, id, error));
                if (_entries.Count > Size) _entries.RemoveAt(0);
            }
            return id;
        }

        public override ErrorLogEntry GetError(string id)
        {
            lock (_entries) return _entries.Find(e => e.Id == id);
        }

        public override int GetErrors(int pageIndex, int pageSize, IList errorEntryList)
        {
            lock (_entries)
            {
                for (int i = _entries.Count - 1 - pageIndex * pageSize, n = 0; i >= 0 && n < pageSize; i--, n++)
                    errorEntryList.Add(_entries[i]);
                return _entries.Count;
            }
        }
    }

    public sealed class ErrorSignalEventArgs : EventArgs
    {
        public ErrorSignalEventArgs(Exception e, HttpContext context) { Exception = e; Context = context; }
        public Exception Exception { get; private set; }
        public HttpContext Context { get; private set; }
    }

    public delegate void ErrorSignalEventHandler(object sender, ErrorSignalEventArgs args);

    /// <summary>
    /// Signals an exception that was handled: it goes to the application's error log, and to any
    /// handler of Raised. There is one signal per application.
    /// </summary>
    public sealed class ErrorSignal
    {
        private static readonly Dictionary<HttpApplication, ErrorSignal> _signals = new Dictionary<HttpApplication, ErrorSignal>();
        private static readonly ErrorSignal _noApplication = new ErrorSignal();

        public event ErrorSignalEventHandler Raised;

        public void Raise(Exception e) { Raise(e, HttpContext.Current); }

        public void Raise(Exception e, HttpContext context)
        {
            if (e == null) throw new ArgumentNullException("e");
            ErrorLog.GetDefault(context).Log(new Error(e, context));
            var handler = Raised;
            if (handler != null) handler(this, new ErrorSignalEventArgs(e, context));
        }

        public static ErrorSignal FromCurrentContext() { return FromContext(HttpContext.Current); }

        public static ErrorSignal FromContext(HttpContext context)
        {
            if (context == null) throw new ArgumentNullException("context");
            return Get(context.ApplicationInstance);
        }

        public static ErrorSignal Get(HttpApplication application)
        {
            if (application == null) return _noApplication;
            lock (_signals)
            {
                ErrorSignal signal;
                if (!_signals.TryGetValue(application, out signal)) _signals.Add(application, signal = new ErrorSignal());
                return signal;
            }
        }
    }

    /// <summary>The errorFilter section: errors matching Assertion are not logged.</summary>
    public class ErrorFilterConfiguration
    {
        public ErrorFilterConfiguration(IAssertion assertion) { Assertion = assertion; }
        public IAssertion Assertion { get; private set; }
    }

    public class ErrorFilterModule
    {
        /// <summary>What an assertion is tested against: the exception and the request's context.</summary>
        public class AssertionHelperContext
        {
            public AssertionHelperContext(Exception e, object context)
            {
                if (e == null) throw new ArgumentNullException("e");
                Exception = e;
                Context = context;
            }
            public Exception Exception { get; private set; }
            public object Context { get; private set; }
        }
    }

    /// <summary>
    /// Hands out the page showing the error log: the list (newest first) or, for the resource
    /// "detail" with ?id=, one error.
    /// </summary>
    public class ErrorLogPageFactory : IHttpHandlerFactory
    {
        public virtual IHttpHandler GetHandler(HttpContext context, string requestType, string url, string pathTranslated)
        {
            var resource = (context.Request.PathInfo ?? "").Trim('/');
            return new ErrorLogPage(resource);
        }

        public virtual void ReleaseHandler(IHttpHandler handler) { }

        private sealed class ErrorLogPage : IHttpHandler
        {
            private readonly string _resource;
            public ErrorLogPage(string resource) { _resource = resource; }
            public bool IsReusable { get { return false; } }

            public void ProcessRequest(HttpContext context)
            {
                var log = ErrorLog.GetDefault(context);
                var response = context.Response;
                response.ContentType = "text/html";
                if (_resource.Equals("detail", StringComparison.OrdinalIgnoreCase))
                {
                    var entry = log.GetError(context.Request.QueryString["id"] ?? "");
                    if (entry == null) { response.StatusCode = 404; response.Write("Error not found."); return; }
                    var error = entry.Error;
                    response.Write("<html><body><h1>" + Enc(error.Type) + ": " + Enc(error.Message) + "</h1>");
                    response.Write("<p>" + Enc(error.Time.ToString("u")) + " " + Enc(error.User) + " " + Enc(error.Url) + "</p>");
                    response.Write("<pre>" + Enc(error.Detail) + "</pre></body></html>");
                    return;
                }
                if (_resource.Length > 0) { response.StatusCode = 404; response.Write("Unknown resource."); return; }
                // The detail links hang under the page's own path, as ELMAH's do (e.g. elmah.axd/detail?id=).
                var detail = Enc(context.Request.FilePath.TrimEnd('/')) + "/detail?id=";
                var entries = new List<ErrorLogEntry>();
                var total = log.GetErrors(0, 50, entries);
                response.Write("<html><body><h1>Error log (" + total + ")</h1><table>");
                foreach (var entry in entries)
                    response.Write("<tr><td>" + Enc(entry.Error.Time.ToString("u")) + "</td><td>" + Enc(entry.Error.Type) + "</td><td><a href=\"" + detail
                        + HttpUtility.UrlEncode(entry.Id) + "\">" + Enc(entry.Error.Message) + "</a></td><td>" + Enc(entry.Error.User) + "</td></tr>");
                response.Write("</table></body></html>");
            }

            private static string Enc(string s) { return HttpUtility.HtmlEncode(s ?? ""); }
        }
    }
}

namespace Elmah.Assertions
{
    /// <summary>A test on an error's context; True means the error is filtered out.</summary>
    public interface IAssertion
    {
        bool Test(object context);
    }
}
