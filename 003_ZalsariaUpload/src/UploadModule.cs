using System;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Collections;
using System.Reflection;
using System.Web.Configuration;

namespace Zalsaria.Upload
{
    /// <summary>
    /// Modul pro ASP.NET zajišťuje přihlášení hendleru pro upload. Toto se děje ve funkci Init,
    /// na kterou se naváže event BeginRequest. Protože většina stránek asi nebude používat upload,
    /// je dobré ověřit si, je-li možné upload provést už při @RequestBegin eventu, nemusí se tak
    /// provádět při dokončování stránky na serveru, tedy se netýká těch requestů, které uploadem
    /// prostě nejsou.
    /// </summary>
    public class UploadModule : IHttpModule
    {

        /// <summary>
        /// Slovník řetězců (views) do UploadedFile objektů s informacemi o aktuálním
        /// progressu nahrávání.
        /// </summary>
        private static Hashtable uploaded_files = Hashtable.Synchronized(new Hashtable());

        public UploadModule()
        {
        }

        /// <summary>
        /// Pro danou stránku vrací záznam o probíhajícím uploadu (pokud nějaký existuje). Datová
        /// struktura je thread-safe, klidně si k ní můžete sami sáhnout z vašich stránek.
        /// </summary>
        /// <param name="upload_guid">Identifikátor daného probíhjícího requestu
        /// (GET["UPLID"]).</param>
        /// <returns>Záznam o uploadu nebo null, pokud upload nebo požadovaný upload
        /// neexistuje.</returns>
        public static UploadedFile GetFile(string upload_guid)
        {
            if (upload_guid == null) return null;
            return (UploadedFile) UploadModule.uploaded_files[upload_guid];
        }

        /// <summary>
        /// Vymaže z pamĕti datový záznam o právě probíhajícím uploadu. Progress takového uploadu
        /// již nelze dohledat. Volejte až ve chvíli, kdy nahrávání o daném souboru již skončilo!
        /// </summary>
        /// <param name="upload_guid">Identifikátor uploadu k vyhození z pamĕti</param>
        public static void RemoveFile (string upload_guid)
        {
            UploadModule.uploaded_files.Remove(upload_guid);
        }

        /// <summary>
        /// Inicializuje instanci modulu. Metodu volá ASP.NET, metodu nevolejte!
        /// </summary>
        /// <param name="context">Aplikační kontext stránky</param>
        public void Init(HttpApplication context)
        {
            context.BeginRequest += new EventHandler(this.Application_BeginRequest);
        }

        /// <summary>
        /// Pokusí se extrahovat MIME-oddělovač z hlaviček requestu. Pokud něco chybí, vrací null,
        /// pokud je vše v pořádku, vrací oddělovač.
        /// </summary>
        byte[] RetrieveBoundary(HttpRequest request)
        {
            string boundary = ReadHeaderField(request.ContentType, "boundary", true);
            if (boundary==null) return null;
            return Encoding.ASCII.GetBytes("--" + boundary + "\r\n");
        }

        /// <summary>
        /// Nacte položku z multipart hlavicky
        /// </summary>
        string ReadHeaderField(string header, string field, bool only_body)
        {
            int p = 0;
            if (!only_body) {
                p = header.IndexOf(':');
                if (p < 0) return null;
                p++;
            }

            while (true) {
                while (header[p]==' ') {
                    p++;
                    if (p==header.Length) return null;
                }
                if (header.IndexOf(field, p)==p) {
                    p = header.IndexOf('=', p);
                    if (p<0) return null;
                    int q = header.IndexOf(';', p);
                    if (q<0) q = header.Length;
                    return header.Substring(p+1, q-p-1);
                } else {
                    p = header.IndexOf(';', p);
                    if (p<0) return null;
                    p++;
                }
            }
        }

        /// <summary>
        /// Nacte z dat radku
        /// </summary>
        string ReadLine(byte[] data, int len, int pos)
        {
            for (int i=pos;i<len-1;i++) {
                if (data[i]==0x0D && data[i+1]==0x0A)
                {
                    if (i==0) return null;
                    return Encoding.ASCII.GetString(data, pos, i-pos);
                }
            }
            return null;
        }

        /// <summary>
        /// Zahodi z nazvu souboru uvozovky
        /// </summary>
        string StripFileName(string file)
        {
            if (file==null) return null;
            if (file.StartsWith("\"")) file = file.Substring(1);
            if (file.EndsWith("\"")) file = file.Substring(0, file.Length-1);
            return file;
        }

        /// <summary>
        /// Určí název souboru, ze kterého se co nejspíše stahuje
        /// </summary>
        string DetermineFileName(byte[] data, int len, byte[] boundary, ref int i)
        {
            string result = null, part;
            int data_len = len - boundary.Length;
            while (i < data_len) {
                int j = 0;
                while (j<boundary.Length && data[i+j]==boundary[j]) {
                    j++;
                    if (i+j==len) return null;
                }
                if (j==boundary.Length) {
                    int pos = i+j;
                    string line = string.Empty;
                    while (!line.StartsWith("Content-Disposition")) {
                        line = ReadLine(data, len, pos);
                        if (line==null) break;
                        pos += line.Length + 2;
                    }
                    if (line!=null) {
                        i = pos;
                        part = StripFileName(ReadHeaderField(line, "filename", false));
                        if (part != null) result=part;
                    }
                }
                i++;
            }
            return result;
        }

        /// <summary>
        /// Načte celé tělo multipart requestu, průběžně aktualizuje progress a načtená data pak
        /// předá dál ke zpracování jako předem načtený obsah.
        /// </summary>
        private void Application_BeginRequest(object source, EventArgs e)
        {
            HttpApplication app = (HttpApplication) source;
            HttpContext context = app.Context;
            HttpRequest request = context.Request;

            // první postup: je to Client-Pull(TM)?
            string upload_guid = request.QueryString["UPLID"];
            if (upload_guid==null || request.FilePath.ToLower().EndsWith("progress.aspx")) {
                return;
            }

            // JAKÝ REQUEST? PROVĚŘOVAT PE¼É ?
            if (request.HttpMethod != "POST") return;
            if (request.ContentType==null || !request.ContentType.StartsWith("multipart/form-data")) return;

            IServiceProvider provider = (IServiceProvider) HttpContext.Current;
            HttpWorkerRequest hwr = (HttpWorkerRequest) provider.GetService(typeof(HttpWorkerRequest));
            // musíme k tomu lízt až do samý stopy; bez ní tělo nepředáme dál, tak ho ani nečteme:
            Type t = hwr.GetType();
            while (t != null && t.FullName != "System.Web.Hosting.ISAPIWorkerRequest")
                t = t.BaseType;
            if (t == null) return;

            int total_len = request.ContentLength;
            if (total_len < 0) return;
            HttpRuntimeSection runtime = context.GetSection("system.web/httpRuntime") as HttpRuntimeSection;
            if (runtime != null && total_len > (long) runtime.MaxRequestLength * 1024) return;
            int remaining = total_len;
            byte[] total = new byte[total_len];
            int pos = 0;
            byte[] boundary = RetrieveBoundary(request);
            if (boundary==null) return;

            // Informace o začátku uploadu
            UploadedFile info = new UploadedFile(total_len);
            uploaded_files[upload_guid] = info;

            // načtení dat
            byte[] preloaded_content = hwr.GetPreloadedEntityBody() ?? new byte[0];
            remaining -= preloaded_content.Length;
            Array.Copy(preloaded_content, 0, total, 0, preloaded_content.Length);
            info.UpdateProgress(preloaded_content.Length);
            int bufLength = 4192;
            byte[] buffer = new byte[bufLength];
            while (remaining>0) {
                int delka = hwr.ReadEntityBody(buffer, remaining<bufLength ? remaining : bufLength);
                Array.Copy(buffer, 0, total, total_len-remaining, delka);
                remaining -= delka;
                if (delka==0) break;
                string file = DetermineFileName(total, total_len - remaining, boundary, ref pos);
                info.UpdateProgress(delka, file);
            }

            // a teď test vystřídáme diverzí, která celý systém málem rozválí... Je to venkoncem požehnání
            // poslat to celý fajn dál.

            BindingFlags fl = (BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            t.GetField("_contentAvailLength", fl).SetValue(hwr, total_len);
            t.GetField("_contentTotalLength", fl).SetValue(hwr, total_len);
            t.GetField( "_preloadedContent", fl).SetValue(hwr, total);
            t.GetField( "_preloadedContentRead", fl).SetValue(hwr, true);

            info.UploadDone();
        }

        public void Dispose() { }
    }
}
