/*
 * Runs the Mailer program end to end as a separate Mono process against a local mail server whose
 * mailbox lies under Maildir. The tests then check the first line of Status.txt and the .eml files
 * that Mailer leaves in a temporary folder kept for each test. The constructor gives every test a
 * fresh folder and an emptied mailbox, and Deliver writes messages straight into the mailbox. Run
 * starts Mailer with positional arguments and waits for it to end. FetchThroughRelay sits between
 * Mailer and the POP3 port so it can read the status partway through the session. As the expected
 * results show, arguments use "Null" for an absent value and "|TECBlank|" in place of a space.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using MailLibrary;
using Xunit;

// Every test empties and fills the one mailbox of stubs/mailserver.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Mailer.Tests
{
    /// <summary>
    /// Starts Mailer.exe under Mono as its calling program does and reads Status.txt and the
    /// folder; stubs/mailserver/start.sh must be running.
    /// </summary>
    public class MailerTests : IDisposable
    {
        /// <summary>
        /// These are passed to Mailer as the server login and ports. Plain and TLS sessions of each
        /// protocol use separate ports, and the relay forwards to Pop3Port.
        /// </summary>
        const string User = "tester", Password = "secret";
        const string Pop3Port = "10110", Pop3sPort = "10995", SmtpPort = "10025", SmtpsPort = "10465";
        /// <summary>
        /// Falls back to a fixed temp path when MAILSERVER_DIR is unset. Deliver writes into its
        /// "new" subfolder, and the constructor empties every file beneath it.
        /// </summary>
        static readonly string Maildir = Path.Combine(Environment.GetEnvironmentVariable("MAILSERVER_DIR") ?? "/tmp/mailserver-stub", "Maildir");
        readonly string folder = Path.Combine(Path.GetTempPath(), "mailer-test-" + Guid.NewGuid().ToString("N"));

        public MailerTests()
        {
            Directory.CreateDirectory(folder);
            // Deletes files only and keeps the folder tree, so Deliver can still write into
            // Maildir/new. A message left over from an earlier test would change counts such as
            // "3;3".
            foreach (string file in Directory.GetFiles(Maildir, "*", SearchOption.AllDirectories))
                File.Delete(file);
        }

        public void Dispose()
        {
            // The recursive delete also removes Status.txt, the saved .eml files and any input
            // files the test wrote.
            Directory.Delete(folder, true);
        }

        static Process StartMailer(string workingDirectory, params string[] args)
        {
            // Only the program path is quoted. The arguments are joined by single spaces without
            // quotes, which is why an argument that holds a space writes |TECBlank| instead.
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Mailer.exe") + "\" " + string.Join(" ", args))
            {
                UseShellExecute = false,
                WorkingDirectory = workingDirectory
            };
            // MONO_IOMAP=all makes Mono resolve paths without regard to case and accept backslash
            // separators.
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(info);
        }

        string Run(params string[] args)
        {
            // A Mailer that hangs past 60 seconds fails the test instead of blocking the run.
            using (Process mailer = StartMailer(folder, args))
                Assert.True(mailer.WaitForExit(60000));
            return Status();
        }

        string Status()
        {
            // Only the first line is compared, which holds results such as "Finished!", "Sent!" or
            // "Error: ...".
            return File.ReadAllLines(Path.Combine(folder, "Status.txt"))[0];
        }

        string[] SavedMessages()
        {
            // Sorting gives a stable order. Because Deliver's ids differ only in a trailing
            // counter, they sort in delivery order for up to nine messages, since "10000000010"
            // would sort before "1000000002".
            return Directory.GetFiles(folder, "*.eml").Select(Path.GetFileName).OrderBy(n => n).ToArray();
        }

        static string[] Deliver(int count)
        {
            var ids = new string[count];
            for (int i = 0; i < count; i++)
            {
                // For i = 0 this gives "1000000001.M1P1.test", which becomes the file name in
                // Maildir/new. The tests use it as the message's UIDL and expect it back as the
                // .eml name.
                ids[i] = "100000000" + (i + 1) + ".M1P1.test";
                // CRLF line ends and a blank line after the header make a complete message. The
                // numbered subject lets tests tell the saved files apart.
                File.WriteAllText(Path.Combine(Maildir, "new", ids[i]),
                    "From: sender@example.com\r\nTo: tester@localhost\r\nSubject: Message " + (i + 1) + "\r\n\r\nBody " + (i + 1) + "\r\n");
            }
            return ids;
        }

        /// <summary>
        /// Relays Mailer's POP3 session and reads Status.txt when the first RETR comes, before
        /// passing it on, then once more when Mailer has ended.
        /// </summary>
        string[] FetchThroughRelay(string lastId)
        {
            var statuses = new List<string>();
            // Mailer is pointed at this loopback port instead of Pop3Port, so every byte it sends
            // passes through here.
            var listener = new TcpListener(IPAddress.Loopback, 10111);
            listener.Start();
            using (Process mailer = StartMailer(folder, "FetchingEmail", folder, "false", "localhost", "10111", User, Password, lastId, "false"))
            using (TcpClient client = listener.AcceptTcpClient())
            using (var server = new TcpClient("127.0.0.1", int.Parse(Pop3Port)))
            {
                // Only the one connection is needed, and stopping frees the port for the next
                // relay.
                listener.Stop();
                NetworkStream fromMailer = client.GetStream(), toServer = server.GetStream();
                // Server replies are copied back to Mailer on a background task. The IOException
                // catch ends that task quietly once either side closes.
                Task.Run(() => { try { toServer.CopyTo(fromMailer); } catch (IOException) { } });
                var buffer = new byte[4096];
                int n;
                try
                {
                    while ((n = fromMailer.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        // Only the first chunk that starts with a lowercase "retr" triggers a
                        // read, so the first entry is the status written before any message is
                        // retrieved. Reading before forwarding keeps Mailer waiting for the reply
                        // meanwhile. For example, three messages with lastId "Null" give "3;3".
                        if (statuses.Count == 0 && Encoding.ASCII.GetString(buffer, 0, n).StartsWith("retr"))
                            statuses.Add(Status());
                        toServer.Write(buffer, 0, n);
                    }
                }
                catch (IOException)
                {
                    // Mailer ends without closing its socket, which resets the connection.
                }
                Assert.True(mailer.WaitForExit(60000));
            }
            // Read after the process ends, this second entry holds the final status, "Finished!"
            // on success.
            statuses.Add(Status());
            return statuses.ToArray();
        }

        [Fact]
        public void FetchingEmail_SavesTheMessagesAfterTheLastOne()
        {
            string[] ids = Deliver(3);
            // "Null" as the last id fetches all three messages, so the status read partway through
            // is "3;3".
            Assert.Equal(new[] { "3;3", "Finished!" }, FetchThroughRelay("Null"));
            Assert.Equal(ids.Select(id => id + ".eml"), SavedMessages());
            Assert.Contains("Subject: Message 1", File.ReadAllText(Path.Combine(folder, ids[0] + ".eml")));

            foreach (string file in Directory.GetFiles(folder, "*.eml"))
                File.Delete(file);
            // With ids[1] as the last id, only ids[2] comes after it, giving "3;1" and one saved
            // file. The earlier delete lets SavedMessages show this fetch alone.
            Assert.Equal(new[] { "3;1", "Finished!" }, FetchThroughRelay(ids[1]));
            Assert.Equal(new[] { ids[2] + ".eml" }, SavedMessages());
        }

        [Fact]
        public void DownloadingEmail_SavesOneMessageByUidl_AndReportsAnUnknownOne()
        {
            string[] ids = Deliver(2);
            // Connects straight to the POP3 port without the relay, and ids[1] selects the second
            // message by its UIDL.
            Assert.Equal("Finished!", Run("DownloadingEmail", folder, "false", "localhost", Pop3Port, User, Password, ids[1], "false"));
            Assert.Equal(new[] { ids[1] + ".eml" }, SavedMessages());
            Assert.Contains("Subject: Message 2", File.ReadAllText(Path.Combine(folder, ids[1] + ".eml")));

            // An id that matches no message gives this exact status.
            Assert.Equal("Error: Due email is not available in the Email Server!",
                Run("DownloadingEmail", folder, "false", "localhost", Pop3Port, User, Password, "no.such.id", "false"));
        }

        [Fact]
        public void SendingEmail_DeliversEveryPart_AndFetchesBackTheSame()
        {
            // The non-ASCII characters and newlines check that encoding and line ends survive the
            // round trip.
            const string text = "Hello 你好\nSecond line\n";
            const string html = "<html><body><p>你好</p><img src=\"cid:RENRONIX_logo\"></body></html>";
            // Because 7 and 13 are odd, i*7 and i*13 cut to a byte run through all 256 values
            // before repeating, so both files cover every byte value.
            byte[] attachment = Enumerable.Range(0, 3000).Select(i => (byte)(i * 7)).ToArray();
            byte[] image = Enumerable.Range(0, 500).Select(i => (byte)(i * 13)).ToArray();
            File.WriteAllText(Path.Combine(folder, "body.txt"), text);
            File.WriteAllText(Path.Combine(folder, "body.html"), html);
            File.WriteAllBytes(Path.Combine(folder, "report 1.pdf"), attachment);
            File.WriteAllBytes(Path.Combine(folder, "logo.png"), image);

            // In order, the arguments after the login are: sender name, sender address, To names
            // and To addresses split by ';', CC, BCC, subject, text body path, HTML body path,
            // message id, attachment, and the inline image given as file~name.
            Assert.Equal("Sent!", Run("SendingEmail", folder, "false", "localhost", SmtpPort, User, Password,
                "张三", "tester@localhost", "Anna;Bob", "anna@example.com;bob@example.com", "carl@example.com",
                "dora@example.com", "测试邮件|TECBlank|Test", Path.Combine(folder, "body.txt"), Path.Combine(folder, "body.html"),
                "id1@localhost", "report|TECBlank|1.pdf", "logo.png~logo"));

            // The sent message lands in the one test mailbox, so fetching everything returns
            // exactly that message.
            Assert.Equal("Finished!", Run("FetchingEmail", folder, "false", "localhost", Pop3Port, User, Password, "Null", "false"));
            byte[] raw = File.ReadAllBytes(Path.Combine(folder, SavedMessages().Single()));
            // The header ends at the first blank line, and ASCII decoding is enough for these
            // header checks.
            string head = Encoding.ASCII.GetString(raw).Split(new[] { "\r\n\r\n" }, StringSplitOptions.None)[0];
            // Every recipient, including the BCC one, shows as a Delivered-To line, yet no Bcc
            // header may remain.
            foreach (string rcpt in new[] { "anna", "bob", "carl", "dora" })
                Assert.Contains("Delivered-To: <" + rcpt + "@example.com>", head);
            Assert.DoesNotContain("\nBcc:", head);

            // Parsing the raw bytes lets the checks below compare the decoded subject, with
            // |TECBlank| turned into a space, as well as the names, both bodies and the exact
            // bytes of each part.
            var message = new TMailMessage(raw);
            Assert.Equal("测试邮件 Test", message.Subject);
            Assert.Equal("tester@localhost", message.From.Address);
            Assert.Equal("张三", message.MessageFromName);
            Assert.Equal(new[] { "Anna <anna@example.com>", "Bob <bob@example.com>" }, message.To.Select(a => a.DisplayName + " <" + a.Address + ">"));
            Assert.Equal(new[] { "carl@example.com" }, message.CC.Select(a => a.Address));
            Assert.Equal(text, message.Body);
            Assert.Equal(html, message.HTMLBody);
            Assert.Equal("report 1.pdf", message.TMailAttachments.Single().FileName);
            Assert.Equal(attachment, message.TMailAttachments.Single().FileBody);
            Assert.Equal("RENRONIX_logo", message.InlineReses.Single().ContentID);
            Assert.Equal(image, message.InlineReses.Single().FileBody);
        }

        [Fact]
        public void OverTls_FetchingAndSendingWork()
        {
            // Passing "true" as the second argument, together with the TLS ports, runs the same
            // operations over TLS.
            string[] ids = Deliver(1);
            Assert.Equal("Finished!", Run("FetchingEmail", folder, "true", "localhost", Pop3sPort, User, Password, "Null", "false"));
            Assert.Equal(new[] { ids[0] + ".eml" }, SavedMessages());

            File.WriteAllText(Path.Combine(folder, "body.txt"), "text");
            File.WriteAllText(Path.Combine(folder, "body.html"), "<p>html</p>");
            Assert.Equal("Sent!", Run("SendingEmail", folder, "true", "localhost", SmtpsPort, User, Password,
                "Null", "tester@localhost", "Null", "tester@localhost", "Null", "Null", "Over|TECBlank|TLS",
                Path.Combine(folder, "body.txt"), Path.Combine(folder, "body.html"), "id2@localhost", "Null", "Null"));
            // This passes only if the fetched message is no longer in new, leaving just the one
            // sent over TLS.
            Assert.Single(Directory.GetFiles(Path.Combine(Maildir, "new")));
        }

        [Fact]
        public void WrongPassword_WritesAnErrorStatus()
        {
            Assert.StartsWith("Error:", Run("FetchingEmail", folder, "false", "localhost", Pop3Port, User, "wrong", "Null", "false"));

            File.WriteAllText(Path.Combine(folder, "body.txt"), "text");
            File.WriteAllText(Path.Combine(folder, "body.html"), "<p>html</p>");
            Assert.StartsWith("Error:", Run("SendingEmail", folder, "false", "localhost", SmtpPort, User, "wrong",
                "Null", "tester@localhost", "Null", "tester@localhost", "Null", "Null", "Refused",
                Path.Combine(folder, "body.txt"), Path.Combine(folder, "body.html"), "id3@localhost", "Null", "Null"));

            // The folder is passed with |TECBlank| for its space, while Status.txt is read from
            // the real folder. So Mailer writes the status to its folder argument, not its working
            // directory.
            string spaced = Path.Combine(folder, "with space");
            Directory.CreateDirectory(spaced);
            using (Process mailer = StartMailer(folder, "FetchingEmail", spaced.Replace(" ", "|TECBlank|"), "false", "localhost", Pop3Port, User, "wrong", "Null", "false"))
                Assert.True(mailer.WaitForExit(60000));
            Assert.StartsWith("Error:", File.ReadAllLines(Path.Combine(spaced, "Status.txt"))[0]);
        }

        [Fact]
        public void FreeAndNoArguments_EndWithoutStatusFile()
        {
            // "Free" with a folder and an empty argument list must each exit with code 0 and write
            // nothing, not even Status.txt.
            foreach (string[] args in new[] { new[] { "Free", folder }, new string[0] })
                using (Process mailer = StartMailer(folder, args))
                {
                    Assert.True(mailer.WaitForExit(60000));
                    Assert.Equal(0, mailer.ExitCode);
                }
            Assert.Empty(Directory.GetFiles(folder));
        }
    }
}
