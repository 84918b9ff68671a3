// Stand-in for IIS, the samples' real host, which can't run here. It hosts an ASP.NET app folder
// under Mono's System.Web and serves it over plain HTTP on 127.0.0.1, one thread a connection.
// Usage: mono IisStandIn.exe <port> <app folder>
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace IisStandIn
{
    public class Program
    {
        public static void Main(string[] args)
        {
            int port = int.Parse(args[0]);
            string app = Path.GetFullPath(args[1]);
            // The new application domain loads the host from the app folder's bin/.
            string self = typeof(Program).Assembly.Location;
            string copy = Path.Combine(Path.Combine(app, "bin"), Path.GetFileName(self));
            if (Path.GetFullPath(self) != copy) File.Copy(self, copy, true);
            Host host = (Host) ApplicationHost.CreateApplicationHost(typeof(Host), "/", app);
            host.Listen(port);
        }
    }

    /// <summary>Lives in the application's domain: accepts connections and hands each request to ASP.NET.</summary>
    public class Host : MarshalByRefObject
    {
        public override object InitializeLifetimeService() { return null; }

        public void Listen(int port)
        {
            TcpListener listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("Listening on http://127.0.0.1:" + port + "/");
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(delegate () { Serve(client); }).Start();
            }
        }

        static void Serve(TcpClient client)
        {
            try
            {
                ISAPIWorkerRequest request = ISAPIWorkerRequest.Read(client);
                if (request == null) client.Close();
                else HttpRuntime.ProcessRequest(request);
            }
            catch (IOException) { client.Close(); }
        }
    }
}
