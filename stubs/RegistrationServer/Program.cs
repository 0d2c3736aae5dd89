// Stand-in for the registration server that ComClass1.UtoCos posts to; not the real service.
// It prints the posted form fields version, kind and datacsv and answers the way UtoCos reads a
// reply: "Error..." (not accepted) unless a test's own call has set Accept.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Web;

namespace RegistrationServer
{
    public static class Program
    {
        // only a test's own call sets this
        public static bool Accept;

        // RegistrationServer.exe http://127.0.0.1:PORT/
        public static void Main(string[] args)
        {
            Serve(args[0]);
        }

        public static void Serve(string prefix)
        {
            if (new Uri(prefix).Host != "127.0.0.1") throw new ArgumentException("127.0.0.1 only: " + prefix);
            var listener = new HttpListener();
            listener.Prefixes.Add(prefix);
            listener.Start();
            while (true)
            {
                var context = listener.GetContext();
                string body;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
                var form = HttpUtility.ParseQueryString(body);
                foreach (var name in new[] { "version", "kind", "datacsv" }) Console.WriteLine(name + ": " + form[name]);
                var reply = Encoding.UTF8.GetBytes(Accept ? "申請を受け付けました。" : "Error: 申請は受け付けられませんでした。");
                context.Response.OutputStream.Write(reply, 0, reply.Length);
                context.Response.Close();
            }
        }
    }
}
