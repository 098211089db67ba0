// Part of the IIS stand-in: passes one HttpListener request (method, URL, headers, body) to ASP.NET
// and its answer (status, headers, body) back to the client.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Web;
using System.Web.Hosting;

namespace SelraVik.Stubs.WebServer
{
    public class ListenerWorkerRequest : HttpWorkerRequest
    {
        readonly HttpListenerContext context;
        readonly HttpListenerRequest request;
        readonly HttpListenerResponse response;
        readonly string path;

        public ListenerWorkerRequest(HttpListenerContext context)
        {
            this.context = context;
            request = context.Request;
            response = context.Response;
            path = Uri.UnescapeDataString(request.Url.AbsolutePath);
        }

        public override string GetAppPath() { return HttpRuntime.AppDomainAppVirtualPath; }
        public override string GetAppPathTranslated() { return HttpRuntime.AppDomainAppPath; }
        public override string GetUriPath() { return path; }
        public override string GetFilePath() { return path; }
        public override string GetPathInfo() { return ""; }
        public override string GetFilePathTranslated() { return MapPath(path); }
        public override string MapPath(string virtualPath)
        {
            string relative = virtualPath.StartsWith("~") ? virtualPath.Substring(1) : virtualPath;
            string app = HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/');
            if (relative.StartsWith(app + "/")) relative = relative.Substring(app.Length);
            return Path.Combine(HttpRuntime.AppDomainAppPath, relative.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }
        public override string GetQueryString() { string q = request.Url.Query; return q.Length > 0 ? q.Substring(1) : ""; }
        public override string GetRawUrl() { return request.RawUrl; }
        public override string GetHttpVerbName() { return request.HttpMethod; }
        public override string GetHttpVersion() { return "HTTP/" + request.ProtocolVersion; }
        public override string GetRemoteAddress() { return request.RemoteEndPoint.Address.ToString(); }
        public override int GetRemotePort() { return request.RemoteEndPoint.Port; }
        public override string GetLocalAddress() { return request.LocalEndPoint.Address.ToString(); }
        public override int GetLocalPort() { return request.LocalEndPoint.Port; }
        public override string GetServerName() { return request.Url.Host; }
        public override string GetProtocol() { return "http"; }
        public override bool IsSecure() { return false; }

        public override string GetKnownRequestHeader(int index) { return request.Headers[GetKnownRequestHeaderName(index)]; }
        public override string GetUnknownRequestHeader(string name) { return request.Headers[name]; }
        public override string[][] GetUnknownRequestHeaders()
        {
            var list = new List<string[]>();
            foreach (string name in request.Headers.AllKeys)
                if (GetKnownRequestHeaderIndex(name) < 0) list.Add(new[] { name, request.Headers[name] });
            return list.ToArray();
        }

        public override byte[] GetPreloadedEntityBody() { return null; }
        public override bool IsEntireEntityBodyIsPreloaded() { return false; }
        public override int GetTotalEntityBodyLength() { return (int)Math.Max(0, request.ContentLength64); }
        public override int ReadEntityBody(byte[] buffer, int size) { return ReadEntityBody(buffer, 0, size); }
        public override int ReadEntityBody(byte[] buffer, int offset, int size)
        {
            int read, total = 0;
            while (total < size && (read = request.InputStream.Read(buffer, offset + total, size - total)) > 0) total += read;
            return total;
        }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            response.StatusCode = statusCode;
            response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            switch (name.ToLowerInvariant())
            {
                case "content-length": response.ContentLength64 = long.Parse(value); break;
                case "content-type": response.ContentType = value; break;
                case "location": response.RedirectLocation = value; break;
                case "transfer-encoding": case "connection": case "server": case "date": break;
                case "keep-alive": response.KeepAlive = true; break;
                default: response.AppendHeader(name, value); break;
            }
        }

        public override void SendResponseFromMemory(byte[] data, int length)
        {
            if (length > 0) response.OutputStream.Write(data, 0, length);
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = File.OpenRead(filename)) SendResponseFromFile(file, offset, length);
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length)
        {
            throw new NotSupportedException();
        }

        void SendResponseFromFile(Stream file, long offset, long length)
        {
            if (length < 0) length = file.Length - offset;
            file.Position = offset;
            var buffer = new byte[64 * 1024];
            int read;
            while (length > 0 && (read = file.Read(buffer, 0, (int)Math.Min(buffer.Length, length))) > 0)
            {
                response.OutputStream.Write(buffer, 0, read);
                length -= read;
            }
        }

        public override void FlushResponse(bool finalFlush) { response.OutputStream.Flush(); }

        public override void EndOfRequest() { response.Close(); }
    }
}
