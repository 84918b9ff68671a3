// Part of the IIS stand-in (see Program.cs): the worker request under the name of IIS's, holding
// the four fields through which UploadModule hands a body it has read itself back to ASP.NET.
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace System.Web.Hosting
{
    public class ISAPIWorkerRequest : HttpWorkerRequest
    {
        // UploadModule sets these by reflection; the body is served from the first three.
        private int _contentAvailLength;
        private int _contentTotalLength;
        private byte[] _preloadedContent;
#pragma warning disable 169
        private bool _preloadedContentRead;
#pragma warning restore 169

        private readonly TcpClient client;
        private readonly NetworkStream stream;
        private string verb, rawUrl, version;
        private readonly List<string[]> headers = new List<string[]>();
        private int unread;
        private string status = "200 OK";
        private readonly StringBuilder responseHeaders = new StringBuilder();
        private bool headersSent;
        private readonly MemoryStream responseBody = new MemoryStream();

        private ISAPIWorkerRequest(TcpClient client)
        {
            this.client = client;
            stream = client.GetStream();
        }

        /// <summary>Reads the request line and headers; what came of the body with them is preloaded.</summary>
        public static ISAPIWorkerRequest Read(TcpClient client)
        {
            ISAPIWorkerRequest wr = new ISAPIWorkerRequest(client);
            byte[] buffer = new byte[8192];
            int len = 0, end;
            while ((end = IndexOfBlankLine(buffer, len)) < 0)
            {
                if (len == buffer.Length) Array.Resize(ref buffer, len * 2);
                int n = wr.stream.Read(buffer, len, buffer.Length - len);
                if (n == 0) return null;
                len += n;
            }
            string[] lines = Encoding.ASCII.GetString(buffer, 0, end).Split(new string[] { "\r\n" }, StringSplitOptions.None);
            string[] first = lines[0].Split(' ');
            if (first.Length != 3) return null;
            wr.verb = first[0];
            wr.rawUrl = first[1];
            wr.version = first[2];
            for (int i = 1; i < lines.Length; i++)
            {
                int colon = lines[i].IndexOf(':');
                if (colon > 0) wr.headers.Add(new string[] { lines[i].Substring(0, colon).Trim(), lines[i].Substring(colon + 1).Trim() });
            }
            int total;
            int.TryParse(wr.GetUnknownRequestHeader("Content-Length"), out total);
            int preloaded = Math.Min(len - end - 4, total);
            wr._preloadedContent = new byte[preloaded];
            Array.Copy(buffer, end + 4, wr._preloadedContent, 0, preloaded);
            wr._contentAvailLength = preloaded;
            wr._contentTotalLength = total;
            wr.unread = total - preloaded;
            return wr;
        }

        private static int IndexOfBlankLine(byte[] b, int len)
        {
            for (int i = 0; i + 3 < len; i++)
                if (b[i] == '\r' && b[i + 1] == '\n' && b[i + 2] == '\r' && b[i + 3] == '\n') return i;
            return -1;
        }

        // As IIS's, none when nothing of the body came with the headers.
        public override byte[] GetPreloadedEntityBody() { return _contentAvailLength > 0 ? _preloadedContent : null; }
        public override bool IsEntireEntityBodyIsPreloaded() { return _contentAvailLength == _contentTotalLength; }

        public override int ReadEntityBody(byte[] buffer, int size)
        {
            if (unread <= 0) return 0;
            int n = stream.Read(buffer, 0, Math.Min(size, unread));
            unread -= n;
            return n;
        }

        public override string GetUnknownRequestHeader(string name)
        {
            foreach (string[] h in headers)
                if (string.Equals(h[0], name, StringComparison.OrdinalIgnoreCase)) return h[1];
            return null;
        }

        public override string GetKnownRequestHeader(int index) { return GetUnknownRequestHeader(GetKnownRequestHeaderName(index)); }

        public override string[][] GetUnknownRequestHeaders()
        {
            List<string[]> unknown = new List<string[]>();
            foreach (string[] h in headers)
                if (GetKnownRequestHeaderIndex(h[0]) < 0) unknown.Add(h);
            return unknown.ToArray();
        }

        public override string GetHttpVerbName() { return verb; }
        public override string GetHttpVersion() { return version; }
        public override string GetRawUrl() { return rawUrl; }
        public override string GetUriPath() { int q = rawUrl.IndexOf('?'); return q < 0 ? rawUrl : rawUrl.Substring(0, q); }
        public override string GetFilePath() { return GetUriPath(); }
        /// <summary>
        /// This stub always returns an empty path info, so the file path is the whole URL path,
        /// while IIS splits off any path that follows the file's name.
        /// </summary>
        public override string GetPathInfo() { return string.Empty; }
        public override string GetQueryString() { int q = rawUrl.IndexOf('?'); return q < 0 ? string.Empty : rawUrl.Substring(q + 1); }
        public override string GetAppPath() { return HttpRuntime.AppDomainAppVirtualPath; }
        public override string GetAppPathTranslated() { return HttpRuntime.AppDomainAppPath; }
        public override string GetFilePathTranslated() { return MapPath(GetFilePath()); }

        public override string MapPath(string virtualPath)
        {
            return Path.Combine(HttpRuntime.AppDomainAppPath, virtualPath.TrimStart('/').Replace('/', Path.DirectorySeparatorChar));
        }

        public override string GetLocalAddress() { return ((IPEndPoint) client.Client.LocalEndPoint).Address.ToString(); }
        public override int GetLocalPort() { return ((IPEndPoint) client.Client.LocalEndPoint).Port; }
        public override string GetRemoteAddress() { return ((IPEndPoint) client.Client.RemoteEndPoint).Address.ToString(); }
        public override int GetRemotePort() { return ((IPEndPoint) client.Client.RemoteEndPoint).Port; }

        public override void SendStatus(int statusCode, string statusDescription) { status = statusCode + " " + statusDescription; }
        public override void SendKnownResponseHeader(int index, string value) { SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value); }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            // Every connection is closed after its response, and says so once.
            if (!string.Equals(name, "Connection", StringComparison.OrdinalIgnoreCase))
                responseHeaders.Append(name).Append(": ").Append(value).Append("\r\n");
        }

        public override void SendResponseFromMemory(byte[] data, int length) { responseBody.Write(data, 0, length); }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (FileStream f = File.OpenRead(filename))
            {
                if (length < 0) length = f.Length - offset;
                f.Seek(offset, SeekOrigin.Begin);
                byte[] data = new byte[length];
                int read = f.Read(data, 0, data.Length);
                responseBody.Write(data, 0, read);
            }
        }

        /// <summary>
        /// Sending by file handle throws NotSupportedException in this stub, while IIS sends the
        /// file's contents.
        /// </summary>
        public override void SendResponseFromFile(IntPtr handle, long offset, long length) { throw new NotSupportedException(); }

        public override void FlushResponse(bool finalFlush)
        {
            if (!headersSent)
            {
                byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\n" + responseHeaders + "Connection: close\r\n\r\n");
                stream.Write(head, 0, head.Length);
                headersSent = true;
            }
            responseBody.WriteTo(stream);
            responseBody.SetLength(0);
        }

        public override void EndOfRequest()
        {
            FlushResponse(true);
            client.Close();
        }
    }
}
