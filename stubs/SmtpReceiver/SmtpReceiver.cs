// A stand-in for an SMTP server, not a mail server: it accepts every message it is sent on
// 127.0.0.1 and keeps each one as a .eml file in a folder; it relays nothing and asks for no
// sign-in. Point the general parameters MailServerAddress/MailPort at it (127.0.0.1 and its port).
// Run: mono SmtpReceiver.exe [port (default 2525)] [folder (default ./mail)]
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SmtpStandIn
{
    public class SmtpReceiver
    {
        private readonly TcpListener _listener;
        private readonly string _folder;
        private int _count;

        public SmtpReceiver(int port, string folder)
        {
            _folder = folder;
            Directory.CreateDirectory(folder);
            _listener = new TcpListener(IPAddress.Loopback, port);
        }

        /// <summary>The port it listens on (the one the system gave when 0 was asked).</summary>
        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

        public string Folder => _folder;

        public void Start()
        {
            _listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void Stop() => _listener.Stop();

        private void Accept()
        {
            while (true)
            {
                TcpClient client;
                try { client = _listener.AcceptTcpClient(); }
                catch (Exception) { return; }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (var stream = client.GetStream())
            using (var reader = new StreamReader(stream, new UTF8Encoding(false)))
            using (var writer = new StreamWriter(stream, new UTF8Encoding(false)) { NewLine = "\r\n", AutoFlush = true })
            {
                try
                {
                    writer.WriteLine("220 127.0.0.1 SMTP stand-in ready");
                    string from = "";
                    var to = new StringBuilder();
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        string verb = line.Length >= 4 ? line.Substring(0, 4).ToUpperInvariant() : line.ToUpperInvariant();
                        switch (verb)
                        {
                            case "EHLO":
                            case "HELO":
                                writer.WriteLine("250 127.0.0.1");
                                break;
                            case "MAIL":
                                from = line.Substring(line.IndexOf(':') + 1).Trim();
                                to.Clear();
                                writer.WriteLine("250 OK");
                                break;
                            case "RCPT":
                                // RCPT is taken even with no MAIL before it, which RFC 5321
                                // requires first; a DATA that follows then keeps the message with
                                // an empty envelope sender.
                                to.Append(line.Substring(line.IndexOf(':') + 1).Trim()).Append(' ');
                                writer.WriteLine("250 OK");
                                break;
                            case "DATA":
                                // no recipient yet: a server refuses the message (RFC 5321, 3.3)
                                if (to.Length == 0) { writer.WriteLine("503 5.5.1 Need RCPT (recipient)"); break; }
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>");
                                Keep(from, to.ToString().Trim(), ReadData(reader));
                                writer.WriteLine("250 OK kept");
                                break;
                            case "RSET":
                                from = "";
                                to.Clear();
                                writer.WriteLine("250 OK");
                                break;
                            case "NOOP":
                                writer.WriteLine("250 OK");
                                break;
                            case "QUIT":
                                writer.WriteLine("221 Bye");
                                return;
                            default:
                                writer.WriteLine("502 Command not implemented");
                                break;
                        }
                    }
                }
                catch (IOException) { }
            }
        }

        private static string ReadData(StreamReader reader)
        {
            var data = new StringBuilder();
            string line;
            while ((line = reader.ReadLine()) != null && line != ".")
            {
                // A line that starts with a dot was sent with one more (RFC 5321, 4.5.2).
                data.Append(line.StartsWith(".") ? line.Substring(1) : line).Append("\r\n");
            }
            return data.ToString();
        }

        private void Keep(string from, string to, string message)
        {
            int number = Interlocked.Increment(ref _count);
            string name = Path.Combine(_folder, DateTime.Now.ToString("yyyyMMdd-HHmmss-fff") + "-" + number + ".eml");
            File.WriteAllText(name, "X-Envelope-From: " + from + "\r\nX-Envelope-To: " + to + "\r\n" + message);
            Console.WriteLine("kept " + name);
        }

        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 2525;
            string folder = args.Length > 1 ? args[1] : "mail";
            var receiver = new SmtpReceiver(port, folder);
            receiver.Start();
            Console.WriteLine("SMTP stand-in on 127.0.0.1:" + receiver.Port + ", keeping messages in " + Path.GetFullPath(folder));
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
