// Part of the IIS stand-in: passes one request (method, URL, headers, body) to ASP.NET and its answer
// (status, headers, body) back to the listener.
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Web;

namespace SelraVik.Stubs.WebServer
{
    public class ListenerWorkerRequest : HttpWorkerRequest
    {
        readonly RequestData request;
        readonly ResponseSink response;
        readonly ManualResetEvent done;

        public ListenerWorkerRequest(RequestData request, ResponseSink response, ManualResetEvent done)
        {
            this.request = request;
            this.response = response;
            this.done = done;
        }

        public override string GetAppPath() { return HttpRuntime.AppDomainAppVirtualPath; }
        public override string GetAppPathTranslated() { return HttpRuntime.AppDomainAppPath; }
        public override string GetUriPath() { return request.Path; }
        public override string GetFilePath() { return request.Path; }
        /// <summary>
        /// Path info is always empty here, so the whole path counts as the file path; IIS splits
        /// any path after the file name off into path info.
        /// </summary>
        public override string GetPathInfo() { return ""; }
        public override string GetFilePathTranslated() { return MapPath(request.Path); }
        public override string MapPath(string virtualPath)
        {
            string relative = virtualPath.StartsWith("~") ? virtualPath.Substring(1) : virtualPath;
            string app = HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/');
            if (relative.StartsWith(app + "/")) relative = relative.Substring(app.Length);
            return Path.Combine(HttpRuntime.AppDomainAppPath, relative.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }
        public override string GetQueryString() { return request.Query; }
        public override string GetRawUrl() { return request.RawUrl; }
        public override string GetHttpVerbName() { return request.Method; }
        public override string GetHttpVersion() { return request.Version; }
        public override string GetRemoteAddress() { return request.RemoteAddress; }
        public override int GetRemotePort() { return request.RemotePort; }
        public override string GetLocalAddress() { return request.LocalAddress; }
        public override int GetLocalPort() { return request.LocalPort; }
        public override string GetServerName() { return request.Host; }
        /// <summary>
        /// Fixed to plain http and not secure, unlike IIS, which reports https and IsSecure true
        /// for requests over TLS.
        /// </summary>
        public override string GetProtocol() { return "http"; }
        public override bool IsSecure() { return false; }

        public override string GetKnownRequestHeader(int index) { return GetUnknownRequestHeader(GetKnownRequestHeaderName(index)); }
        public override string GetUnknownRequestHeader(string name)
        {
            var header = request.Headers.FirstOrDefault(h => string.Equals(h[0], name, StringComparison.OrdinalIgnoreCase));
            return header == null ? null : header[1];
        }
        public override string[][] GetUnknownRequestHeaders() { return request.Headers.Where(h => GetKnownRequestHeaderIndex(h[0]) < 0).ToArray(); }

        public override byte[] GetPreloadedEntityBody() { return request.Body; }
        public override bool IsEntireEntityBodyIsPreloaded() { return true; }
        public override int GetTotalEntityBodyLength() { return request.Body.Length; }
        /// <summary>
        /// The whole body is preloaded into the request, so nothing is left to read and this always
        /// gives 0.
        /// </summary>
        public override int ReadEntityBody(byte[] buffer, int size) { return 0; }

        public override void SendStatus(int statusCode, string statusDescription) { response.Status(statusCode, statusDescription); }
        public override void SendKnownResponseHeader(int index, string value) { response.Header(GetKnownResponseHeaderName(index), value); }
        public override void SendUnknownResponseHeader(string name, string value) { response.Header(name, value); }

        public override void SendResponseFromMemory(byte[] data, int length)
        {
            if (length > 0) response.Write(length == data.Length ? data : data.Take(length).ToArray(), length);
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename))
            {
                if (length < 0) length = file.Length - offset;
                file.Position = offset;
                var buffer = new byte[64 * 1024];
                int read;
                while (length > 0 && (read = file.Read(buffer, 0, (int)Math.Min(buffer.Length, length))) > 0)
                {
                    response.Write(buffer, read);
                    length -= read;
                }
            }
        }

        /// <summary>
        /// Sending a file by its handle throws here, unlike IIS, which sends that file's bytes.
        /// </summary>
        public override void SendResponseFromFile(IntPtr handle, long offset, long length) { throw new NotSupportedException(); }

        public override void FlushResponse(bool finalFlush) { response.Flush(); }

        public override void EndOfRequest() { done.Set(); }
    }
}
