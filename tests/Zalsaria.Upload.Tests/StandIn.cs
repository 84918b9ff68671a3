using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;

namespace Zalsaria.Upload.Tests
{
    /// <summary>
    /// Runs a sample's app folder on the IIS stand-in in stubs/, as the README starts it, and
    /// speaks HTTP to it the way a browser does.
    /// </summary>
    public class StandIn : IDisposable
    {
        public const string Boundary = "----upload-test";
        public const string ContentType = "multipart/form-data; boundary=" + Boundary;

        private readonly Process process;
        private readonly int port;

        public StandIn(string appFolder)
        {
            string root = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(root, "stubs"))) root = Path.GetDirectoryName(root);
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            port = ((IPEndPoint) free.LocalEndpoint).Port;
            free.Stop();
            ProcessStartInfo start = new ProcessStartInfo("mono", "stubs/IisStandIn/bin/IisStandIn.exe " + port + " " + appFolder);
            start.WorkingDirectory = root;
            start.UseShellExecute = false;
            start.RedirectStandardOutput = true;
            process = Process.Start(start);
            if (process.StandardOutput.ReadLine() == null) throw new InvalidOperationException("the stand-in did not start");
        }

        public string Fetch(string path, string cookie)
        {
            return Send("GET", path, cookie, null, new byte[0], 0, null);
        }

        /// <summary>Sends the body's first <paramref name="split"/> bytes, runs
        /// <paramref name="midway"/>, sends the rest and returns the whole response.</summary>
        public string Send(string verb, string path, string cookie, string contentType, byte[] body, int split, Action midway)
        {
            using (TcpClient client = new TcpClient("127.0.0.1", port))
            {
                client.ReceiveTimeout = 60000;
                NetworkStream stream = client.GetStream();
                // Content-Length always gives the whole body, even when the body is split, so the
                // server waits for the rest.
                byte[] head = Encoding.ASCII.GetBytes(verb + " " + path + " HTTP/1.1\r\nHost: 127.0.0.1\r\nContent-Length: " + body.Length
                    + (contentType == null ? "" : "\r\nContent-Type: " + contentType)
                    + (cookie == null ? "" : "\r\nCookie: " + cookie) + "\r\n\r\n");
                stream.Write(head, 0, head.Length);
                stream.Write(body, 0, split);
                if (midway != null) midway();
                stream.Write(body, split, body.Length - split);
                return new StreamReader(stream, Encoding.UTF8).ReadToEnd();
            }
        }

        /// <summary>The multipart body that the upload button posts back from <paramref name="page"/>.</summary>
        public static byte[] Upload(string page, string fileName, string content)
        {
            StringBuilder b = new StringBuilder();
            // The fields come in name and value pairs: the postback target and argument that the
            // button's script sends, and the view state scraped from the page.
            string[] fields = { "__EVENTTARGET", "submit_btn", "__EVENTARGUMENT", "click", "__VIEWSTATE", Match(page, "id=\"__VIEWSTATE\" value=\"([^\"]*)\"") };
            for (int i = 0; i < fields.Length; i += 2)
                b.Append("--" + Boundary + "\r\nContent-Disposition: form-data; name=\"" + fields[i] + "\"\r\n\r\n" + fields[i + 1] + "\r\n");
            // The file part carries the given name and content. An empty name imitates a file
            // input left empty.
            b.Append("--" + Boundary + "\r\nContent-Disposition: form-data; name=\"soubor\"; filename=\"" + fileName + "\"\r\n");
            b.Append("Content-Type: application/octet-stream\r\n\r\n" + content + "\r\n--" + Boundary + "--\r\n");
            return Encoding.ASCII.GetBytes(b.ToString());
        }

        public static string Match(string text, string pattern)
        {
            // A failed match gives an empty Groups[1].Value, so this returns "" and does not
            // throw.
            return Regex.Match(text, pattern).Groups[1].Value;
        }

        public void Dispose()
        {
            // WaitForExit makes the process end before the fixture is done.
            process.Kill();
            process.WaitForExit();
        }
    }
}
