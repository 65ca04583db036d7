/*
 * Copies the web application's src folder into a temporary directory, rewrites the copy's
 * Web.config settings and session timeout, and hosts it in a new application domain through
 * ApplicationHost. Host is created inside that domain and reached through a remoting proxy. Its
 * Get sends one Default.aspx request through Request, which supplies the caller's cookie and keeps
 * the one the response sets. Log and LogHas read the copy's logs folder, where the server writes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using System.Xml;

namespace orAspWebRoot.Tests
{
    /// <summary>
    /// A copy of the web application in a folder of its own, with its Web.config settings made
    /// absolute and some replaced, hosted in this process by the ASP.NET runtime's hosting API.
    /// </summary>
    public sealed class Site
    {
        public readonly string Root;
        public readonly Host Host;

        public Site(IDictionary<string, string> settings, string sessionTimeout)
        {
            string src = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test's base folder to the first folder holding src/Web.config.
            // TrimEnd drops the trailing slash, without which GetDirectoryName would return the
            // same folder.
            while (!File.Exists(Path.Combine(src, "src", "Web.config")))
                src = Path.GetDirectoryName(src.TrimEnd('/'));
            src = Path.Combine(src, "src");
            Root = Path.Combine(Path.GetTempPath(), "orweb-" + Guid.NewGuid().ToString("N"));
            Copy(src, Root);
            Directory.CreateDirectory(Path.Combine(Root, "logs"));
            // The test assembly goes into bin so that the new application domain can load the Host
            // type.
            File.Copy(typeof(Site).Assembly.Location, Path.Combine(Root, "bin", Path.GetFileName(typeof(Site).Assembly.Location)));

            XmlDocument config = new XmlDocument();
            config.Load(Path.Combine(Root, "Web.config"));
            foreach (XmlElement add in config.SelectNodes("/configuration/appSettings/add"))
            {
                string key = add.GetAttribute("key");
                // A caller's value replaces the shipped one. Every key but the three named is
                // joined onto the copy's root: a relative "logs" becomes Root/logs, while an
                // absolute path, such as a temporary startup script, stays as it is because
                // Path.Combine keeps a rooted second path.
                string value = settings.ContainsKey(key) ? settings[key] : add.GetAttribute("value");
                if (key != "ORWEB_LOGLEVEL" && key != "ORWEB_IIS_SITE" && key != "FENVAVEL_LIC_FILE")
                    value = Path.Combine(Root, value);
                add.SetAttribute("value", value);
            }
            ((XmlElement)config.SelectSingleNode("//sessionState")).SetAttribute("timeout", sessionTimeout);
            config.Save(Path.Combine(Root, "Web.config"));

            // Creates the domain rooted at the copy under virtual path "/" and returns a proxy to
            // the Host made inside it.
            Host = (Host)ApplicationHost.CreateApplicationHost(typeof(Host), "/", Root);
        }

        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (string file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
            foreach (string dir in Directory.GetDirectories(from))
            {
                string name = Path.GetFileName(dir);
                // obj and logs are skipped at every depth; the constructor creates an empty logs
                // folder instead.
                if (name != "obj" && name != "logs")
                    Copy(dir, Path.Combine(to, name));
            }
        }

        public string Log(string name)
        {
            // ReadWrite sharing lets the file be read while the server still holds it open for
            // writing.
            using (FileStream stream = new FileStream(Path.Combine(Root, "logs", name), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                return new StreamReader(stream).ReadToEnd();
        }

        /// <summary>Waits up to a limit for a log file to hold a text.</summary>
        public bool LogHas(string name, string text, int seconds)
        {
            // Tries every 100 ms, so seconds = 5 gives 50 tries. The existence check keeps Log
            // from throwing before the file is created.
            for (int i = 0; i < seconds * 10; i++)
            {
                if (File.Exists(Path.Combine(Root, "logs", name)) && Log(name).Contains(text))
                    return true;
                Thread.Sleep(100);
            }
            return false;
        }
    }

    /// <summary>Runs inside the application's domain and hands requests to the runtime.</summary>
    public class Host : MarshalByRefObject
    {
        public override object InitializeLifetimeService()
        {
            // A null lease keeps the object alive for the life of its domain, so the proxy does
            // not expire during a long test.
            return null;
        }

        /// <summary>Requests Default.aspx with a query; cookie carries the session, as a browser's would.</summary>
        public string Get(string query, ref string cookie)
        {
            StringWriter output = new StringWriter();
            Request request = new Request(query, output, cookie);
            HttpRuntime.ProcessRequest(request);
            // The request may finish on another thread. The wait's result is ignored, so after ten
            // seconds whatever has been written is returned.
            request.Done.WaitOne(10000);
            // The cookie is replaced only when the response sets one, so the same session carries
            // over to later calls.
            if (request.Cookie != null)
                cookie = request.Cookie;
            return output.ToString();
        }

        public void End()
        {
            HttpRuntime.UnloadAppDomain();
        }
    }

    internal class Request : SimpleWorkerRequest
    {
        private readonly string mCookie;
        public string Cookie;
        public readonly ManualResetEvent Done = new ManualResetEvent(false);

        public Request(string query, TextWriter output, string cookie) : base("Default.aspx", query, output)
        {
            mCookie = cookie;
        }

        public override string GetKnownRequestHeader(int index)
        {
            return index == HeaderCookie ? mCookie : base.GetKnownRequestHeader(index);
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            if (index == HeaderSetCookie)
                Cookie = value.Split(';')[0];
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            if (name == "Set-Cookie")
                Cookie = value.Split(';')[0];
        }

        public override void EndOfRequest()
        {
            base.EndOfRequest();
            // Set after the base call, so the output is complete when Get stops waiting.
            Done.Set();
        }
    }
}
