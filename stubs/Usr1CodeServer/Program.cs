// Stand-in for the DualMike USR1 code web service: "Usr1CodeServer.exe PORT FILE.sql" serves
// http://127.0.0.1:PORT/webservices/dualmike/requestusr1code.php. Each request gets the
// encryptedcode of the next unused row of FILE.sql (as makeCryptedCode writes it), and that row is
// then marked used in the file; the answer is empty when no row is left.
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

static class Program
{
    static readonly Regex Row = new Regex(@"\(""((?:[^""\\]|\\.)*)"",""((?:[^""\\]|\\.)*)"",""0""\)");

    static void Main(string[] args)
    {
        var listener = new HttpListener();
        listener.Prefixes.Add("http://127.0.0.1:" + args[0] + "/webservices/dualmike/");
        listener.Start();
        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            string answer = "";
            if (context.Request.Url.AbsolutePath == "/webservices/dualmike/requestusr1code.php")
            {
                string sql = File.ReadAllText(args[1]);
                Match row = Row.Match(sql);
                if (row.Success)
                {
                    answer = Regex.Replace(row.Groups[2].Value, @"\\(.)", "$1");
                    File.WriteAllText(args[1], sql.Substring(0, row.Index) + row.Value.Substring(0, row.Length - 4) + "\"1\")" + sql.Substring(row.Index + row.Length));
                }
            }
            byte[] body = Encoding.UTF8.GetBytes(answer);
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }
    }
}
