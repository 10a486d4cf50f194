/*
 * Runs a minimal SMTP exchange on loopback port 25 as a task while clsEMail sends one HTML mail
 * with an attachment to two recipients. The test then searches the captured transcript for each
 * expected piece. The listener is started before SendMail so the client's connection is accepted,
 * and it is stopped in finally so port 25 is freed even when an assertion fails. A second mail
 * with no recipient must throw, and the test checks the message of that exception.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using VelneTro;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>VelneTro.clsEMail through an SMTP server on this machine's port 25, the port clsEMail sends to.</summary>
    public class MailTests
    {
        /// <summary>A loopback SMTP server for one mail: it answers every command and hands back the commands and the message.</summary>
        private static async Task<string> ReceiveOneMail(TcpListener listener)
        {
            using (TcpClient client = await listener.AcceptTcpClientAsync())
            {
                var reader = new StreamReader(client.GetStream(), Encoding.ASCII);
                var writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
                var mail = new StringBuilder();
                bool data = false;
                writer.WriteLine("220 localhost");
                // The loop's increment clause appends every received line, commands and message
                // text alike, so the transcript holds the whole conversation.
                for (string line; (line = await reader.ReadLineAsync()) != null; mail.AppendLine(line))
                {
                    // Inside DATA no reply is sent until the lone dot that ends the message; that
                    // dot falls through, turns data off and is answered 250.
                    if (data && line != ".") continue;
                    data = line == "DATA";
                    // A DATA command gets 354 so the client sends the message, QUIT gets 221, and
                    // everything else gets 250.
                    writer.WriteLine(data ? "354 go on" : line == "QUIT" ? "221 bye" : "250 OK");
                    if (line == "QUIT") break;
                }
                return mail.ToString();
            }
        }

        [Fact]
        public void SendMail_DeliversSubjectBodyAndAttachmentToEachRecipient_AndRefusesAMailWithNoRecipient()
        {
            string attachment = Path.Combine(Path.GetTempPath(), "report_" + Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(attachment, "P1 scores uploaded");
            var listener = new TcpListener(IPAddress.Loopback, 25);
            listener.Start();
            try
            {
                Task<string> received = ReceiveOneMail(listener);
                new clsEMail { SMTPHost = "127.0.0.1", MailTo = "lead@example.test;staff@example.test", MailSubject = "Exam P1 scores",
                    MailBody = "<b>All scores uploaded</b>", colAttachment = new List<string> { attachment } }.SendMail();
                // Result blocks until the server task returns after QUIT or after the client
                // closes the connection.
                string mail = received.Result;
                foreach (string part in new[] { "RCPT TO:<lead@example.test>", "RCPT TO:<staff@example.test>", "Subject: Exam P1 scores",
                    "<b>All scores uploaded</b>", "filename=" + Path.GetFileName(attachment), Convert.ToBase64String(Encoding.ASCII.GetBytes("P1 scores uploaded")) })
                    Assert.Contains(part, mail);
            }
            finally
            {
                listener.Stop();
            }

            Exception ex = Assert.Throws<Exception>(() => new clsEMail { SMTPHost = "127.0.0.1", MailSubject = "nobody" }.SendMail());
            Assert.Equal("SendMail() 沒有收件者!", ex.Message);
        }
    }
}
