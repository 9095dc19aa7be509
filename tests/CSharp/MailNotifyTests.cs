/*
 * Checks the mail plug-in's settings model and sender. The first test starts a local Python SMTP
 * server and points PluginSettings at it. It sends one mail through SendMail, then reads the
 * server's printed output back to check the headers, the encoded subject and the body. The other
 * two tests write values through Setting and reload them from serialized PluginSettings, and they
 * check the defaults and which text encodings Setting keeps. WaitForPort waits for the server to
 * accept connections, Decode turns transfer-encoded text back into bytes, and Secure and Plain
 * convert between string and SecureString.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using Alsario.NamaAlert.Extension;
using Alsario.NamaAlert.Extension.Model;
using Xunit;

namespace Alsario.Tests
{
    /// <summary>
    /// 014's mail plug-in beneath the MailNotify class (which implements IPlugin and can't be
    /// loaded under Mono): Model.Setting over PluginSettings and Model.SendMail.
    /// </summary>
    public class MailNotifyTests
    {
        /// <summary>The alert job: the mail reaches an SMTP server with its subject and body in the default encoding.</summary>
        [Fact]
        public void SendMailDeliversTheAlertMail()
        {
            int port = AlsarioNamaAlertEngine.LiveServiceTest.ClosedPort();

            // The output callback runs on another thread, so every access to this builder is done
            // under a lock on it.
            var received = new StringBuilder();
            // Set when the server prints its end-of-message marker, so the test waits for a
            // complete mail rather than for the process to exit.
            var ended = new ManualResetEventSlim();
            // The -u flag keeps Python's output unbuffered, so each printed line reaches
            // OutputDataReceived while the test is still waiting.
            var info = new ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" + port)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            using (var server = Process.Start(info))
            {
                server.OutputDataReceived += (s, e) =>
                {
                    // A null Data marks the end of the output stream.
                    if (e.Data == null) return;
                    lock (received) received.AppendLine(e.Data);
                    if (e.Data == "------------ END MESSAGE ------------") ended.Set();
                };
                server.BeginOutputReadLine();
                try
                {
                    // Sending before the server is listening would fail with a connection error.
                    WaitForPort(port);
                    var settings = new PluginSettings();
                    settings.SetString("FromMailAddress", "alert@example.com");
                    settings.SetString("ToMailAddress", "user@example.com");
                    settings.SetString("SmtpServer", "127.0.0.1");
                    settings.SetInteger("SmtpPort", port);
                    settings.SetString("SmtpUserName", "");

                    // No TextEncoding is stored here, so the ISO-2022-JP default asserted in the
                    // third test applies.
                    new SendMail(new Setting(settings)).Send("テスト番組", "http://live.example/lv1\n番組の説明です");

                    // The failure message includes whatever output arrived, to show how far the
                    // server got.
                    Assert.True(ended.Wait(TimeSpan.FromSeconds(30)), "no mail arrived: " + received);
                }
                finally
                {
                    // Killing the server in finally stops it from outliving a failed send or a
                    // failed assertion.
                    server.Kill();
                    server.WaitForExit();
                }
            }

            string mail;
            lock (received) mail = received.ToString();
            // The printed mail is split at the X-Peer line: everything before it is treated as
            // headers, and the body starts on the following line.
            var headers = mail.Substring(0, mail.IndexOf("X-Peer:", StringComparison.Ordinal));
            var body = mail.Substring(mail.IndexOf('\n', mail.IndexOf("X-Peer:", StringComparison.Ordinal)) + 1);
            body = body.Substring(0, body.IndexOf("------------ END MESSAGE", StringComparison.Ordinal));
            var jis = Encoding.GetEncoding("ISO-2022-JP");

            Assert.Contains("From: \"NamaAlert Mail-Plugin\" <alert@example.com>", headers);
            Assert.Contains("To: \"user@example.com\" <user@example.com>", headers);
            Assert.Contains("charset=iso-2022-jp", headers, StringComparison.OrdinalIgnoreCase);
            // Matches an encoded word of the form =?charset?Q-or-B?payload?=. Group 1 picks the
            // decoder and group 2 holds the payload.
            var subject = Regex.Match(headers, @"Subject: =\?iso-2022-jp\?([QB])\?(.*)\?=", RegexOptions.IgnoreCase);
            Assert.True(subject.Success, headers);
            Assert.Equal("テスト番組", jis.GetString(Decode(subject.Groups[2].Value, subject.Groups[1].Value)));
            // If the header is absent, Value is empty and Decode takes its quoted-printable path,
            // which returns plain ASCII unchanged.
            var transfer = Regex.Match(headers, @"Content-Transfer-Encoding: (\S+)").Groups[1].Value;
            Assert.Equal("http://live.example/lv1\n番組の説明です",
                jis.GetString(Decode(body, transfer)).Replace("\r\n", "\n").Trim('\n'));
        }

        /// <summary>The options job: what the setting writes comes back, after a save and a load, through a new one.</summary>
        [Fact]
        public void SettingValuesSurviveSaveAndLoad()
        {
            var saved = new PluginSettings();
            var setting = new Setting(saved);
            setting.FromMailAddress = "alert@example.com";
            setting.ToMailAddress = "user@example.com";
            setting.TextEncoding = "UTF-8";
            setting.SmtpServer = "127.0.0.1";
            setting.SmtpPort = 587;
            setting.SmtpUserName = "user";
            setting.SmtpPassword = Secure("secret");
            setting.SmtpUseSsl = true;

            var loaded = new PluginSettings();
            // Going through a string and back means only what serialization writes can survive the
            // round trip.
            loaded.Deserialize(XElement.Parse(saved.Serialize().ToString()));
            var read = new Setting(loaded);

            Assert.Equal("alert@example.com", read.FromMailAddress);
            Assert.Equal("user@example.com", read.ToMailAddress);
            Assert.Equal("UTF-8", read.TextEncoding);
            Assert.Equal("127.0.0.1", read.SmtpServer);
            Assert.Equal(587, read.SmtpPort);
            Assert.Equal("user", read.SmtpUserName);
            Assert.Equal("secret", Plain(read.SmtpPassword));
            Assert.True(read.SmtpUseSsl);
            // SmtpUseAuth is never assigned, yet it reads true, so its value comes from the other
            // stored values.
            Assert.True(read.SmtpUseAuth);
        }

        /// <summary>
        /// Checks defaults on empty settings, and that an unknown stored name (EUC-JP) reads as
        /// ISO-2022-JP. Assigning UTF-16 leaves ISO-2022-JP in the store, while Shift_JIS is stored
        /// as given.
        /// </summary>
        [Fact]
        public void SettingDefaultsAndUnknownEncoding()
        {
            var empty = new Setting(new PluginSettings());
            Assert.Equal(25, empty.SmtpPort);
            Assert.Equal("ISO-2022-JP", empty.TextEncoding);
            Assert.False(empty.SmtpUseSsl);
            Assert.False(empty.SmtpUseAuth);

            var settings = new PluginSettings();
            settings.SetString("TextEncoding", "EUC-JP");
            var setting = new Setting(settings);
            Assert.Equal("ISO-2022-JP", setting.TextEncoding);
            setting.TextEncoding = "UTF-16";
            Assert.Equal("ISO-2022-JP", settings.GetString("TextEncoding"));
            setting.TextEncoding = "Shift_JIS";
            Assert.Equal("Shift_JIS", settings.GetString("TextEncoding"));
        }

        static void WaitForPort(int port)
        {
            // Retries every 50 ms for up to 30 seconds, and after the deadline rethrows the last
            // SocketException.
            var deadline = DateTime.UtcNow.AddSeconds(30);
            while (true)
            {
                try
                {
                    using (var client = new TcpClient()) client.Connect(IPAddress.Loopback, port);
                    return;
                }
                catch (SocketException)
                {
                    if (DateTime.UtcNow > deadline) throw;
                    Thread.Sleep(50);
                }
            }
        }

        /// <summary>Undoes base64 (B) or quoted-printable (Q, with _ for a space), giving the encoded bytes.</summary>
        static byte[] Decode(string text, string transfer)
        {
            if (transfer.Equals("B", StringComparison.OrdinalIgnoreCase) || transfer.Equals("base64", StringComparison.OrdinalIgnoreCase))
                return Convert.FromBase64String(Regex.Replace(text, @"\s", ""));
            // Only header encoded words use _ for a space, so body quoted-printable keeps
            // underscores.
            if (transfer.Equals("Q", StringComparison.OrdinalIgnoreCase)) text = text.Replace('_', ' ');
            // Removes soft line breaks, which join a wrapped line back together.
            text = Regex.Replace(text, "=\r?\n", "");
            // The capturing group keeps each =XX token in the split result. For example, "a=1Bb"
            // splits into "a", "=1B" and "b", giving the bytes 0x61, 0x1B and 0x62. Only uppercase
            // hex is recognized.
            return Regex.Split(text, "(=[0-9A-F]{2})").SelectMany(part =>
                Regex.IsMatch(part, "^=[0-9A-F]{2}$") ? new[] { Convert.ToByte(part.Substring(1), 16) } : Encoding.ASCII.GetBytes(part)).ToArray();
        }

        static SecureString Secure(string text)
        {
            var secure = new SecureString();
            foreach (char c in text) secure.AppendChar(c);
            return secure;
        }

        static string Plain(SecureString secure)
        {
            // The unmanaged BSTR copy is zeroed and freed in finally, even if the conversion
            // throws.
            var ptr = Marshal.SecureStringToBSTR(secure);
            try { return Marshal.PtrToStringBSTR(ptr); }
            finally { Marshal.ZeroFreeBSTR(ptr); }
        }
    }
}
