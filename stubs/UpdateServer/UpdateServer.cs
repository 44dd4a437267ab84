// Stand-in for the software update server (a host, not rebuilt): a plain HTTP server that serves the files of one
// folder (check.xml, which names the last version and its file, and that file) at the address that the program's
// appParams.xml gives in lastVersionInfo/folderPath. Files that the folder lacks answer 404.
using System;
using System.IO;
using System.Net;
using System.Threading;

namespace UpdateServer
{
    public class UpdateServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly string _folder;

        /// <param name="prefix">The folder's address, e.g. http://127.0.0.1:8088/updates/ (from appParams.xml).</param>
        /// <param name="folder">The local folder whose files are served.</param>
        public UpdateServer(string prefix, string folder)
        {
            _folder = folder;
            _listener.Prefixes.Add(prefix.EndsWith("/") ? prefix : prefix + "/");
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception exc) when (exc is HttpListenerException || exc is ObjectDisposedException || exc is InvalidOperationException)
                {
                    return;
                }
                string path = Path.Combine(_folder, Path.GetFileName(context.Request.Url.AbsolutePath));
                if (File.Exists(path))
                {
                    byte[] content = File.ReadAllBytes(path);
                    context.Response.ContentLength64 = content.Length;
                    context.Response.OutputStream.Write(content, 0, content.Length);
                }
                else
                    context.Response.StatusCode = 404;
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            _listener.Close();
        }

        /// <summary>Serves a folder until Enter: UpdateServer.exe http://127.0.0.1:8088/updates/ folder</summary>
        public static void Main(string[] args)
        {
            using (new UpdateServer(args[0], args[1]))
                Console.ReadLine();
        }
    }
}
