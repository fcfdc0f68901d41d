/*
 * Tests MailTools end to end against a loopback SMTP listener that serves a single connection, and
 * against a port that was just released. The listener starts its accept loop on a background task
 * in its constructor, so it is created before the mail is built and sent. From, Rcpt and Data are
 * filled on that task, so the test waits on Done before asserting on them.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Xunit;

public class MailToolsTests
{
    // A one-mail SMTP listener on 127.0.0.1: records the envelope and the DATA it receives.
    class SmtpListener
    {
        /// <summary>
        /// Port 0 makes the system choose a free port, which Port reads back once the listener has
        /// started.
        /// </summary>
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;
        public string From, Data;
        public readonly System.Collections.Generic.List<string> Rcpt = new System.Collections.Generic.List<string>();
        public Task Done;

        public SmtpListener()
        {
            listener.Start();
            // Only one client is accepted; after QUIT or a closed connection the listener stops,
            // so a second Send would find no server.
            Done = Task.Run(() =>
            {
                using (var client = listener.AcceptTcpClient())
                using (var stream = client.GetStream())
                {
                    var reader = new StreamReader(stream, Encoding.ASCII);
                    var writer = new StreamWriter(stream, Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true };
                    writer.WriteLine("220 test");
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        // Commands match case-insensitively, but addresses are cut from the
                        // original line: Substring(10) drops the ten characters of "MAIL FROM:"
                        // and Substring(8) drops "RCPT TO:".
                        string cmd = line.ToUpperInvariant();
                        if (cmd.StartsWith("EHLO") || cmd.StartsWith("HELO")) writer.WriteLine("250 ok");
                        else if (cmd.StartsWith("MAIL FROM:")) { From = line.Substring(10); writer.WriteLine("250 ok"); }
                        else if (cmd.StartsWith("RCPT TO:")) { Rcpt.Add(line.Substring(8)); writer.WriteLine("250 ok"); }
                        else if (cmd == "DATA")
                        {
                            writer.WriteLine("354 go");
                            var sb = new StringBuilder();
                            while ((line = reader.ReadLine()) != null && line != ".") sb.AppendLine(line);
                            Data = sb.ToString();
                            writer.WriteLine("250 queued");
                        }
                        else if (cmd == "QUIT") { writer.WriteLine("221 bye"); break; }
                        else writer.WriteLine("250 ok");
                    }
                }
                listener.Stop();
            });
        }
    }

    [Fact]
    public void SendsMailWithAttachmentAndCopy_MissingAttachmentRefused()
    {
        var smtp = new SmtpListener();
        string file = Path.Combine(Path.GetTempPath(), "rapport-test.txt");
        File.WriteAllText(file, "contenu");
        var mail = new DrariZa.MailTools("from@test.local", "to@test.local", "Sujet", "Corps du mail", "127.0.0.1:" + smtp.Port, pCopy: "cc@test.local");
        Assert.True(mail.Attach(file));
        // A random GUID name gives a file that cannot exist; refusing it sets LastErrorCode to -1
        // without dropping the attachment already accepted.
        Assert.False(mail.Attach(Path.Combine(Path.GetTempPath(), "absent-" + Guid.NewGuid() + ".txt")));
        Assert.Equal(-1, mail.LastErrorCode);
        Assert.True(mail.Send(), mail.LastErrorString);
        Assert.True(smtp.Done.Wait(10000));
        // The sender line may keep a leading space after the colon, hence the Trim.
        Assert.Equal("<from@test.local>", smtp.From.Trim());
        Assert.Contains("<to@test.local>", smtp.Rcpt);
        Assert.Contains("<cc@test.local>", smtp.Rcpt);
        Assert.Contains("Subject: Sujet", smtp.Data);
        Assert.Contains("Corps du mail", smtp.Data);
        Assert.Contains("rapport-test.txt", smtp.Data);
    }

    [Fact]
    public void SendToClosedPortFails()
    {
        // Starting and then stopping a listener on port 0 yields a port that is free and almost
        // surely closed when Send connects.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        int port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        var mail = new DrariZa.MailTools("from@test.local", "to@test.local", "S", "B", "127.0.0.1:" + port);
        Assert.False(mail.Send());
        Assert.False(string.IsNullOrEmpty(mail.LastErrorString));
        // A failed connection leaves a message in LastErrorString and LastErrorCode at -1.
        Assert.Equal(-1, mail.LastErrorCode);
    }
}
