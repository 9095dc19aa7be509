/*
 * Builds and sends one email from the current ISetting values without blocking the caller. Each
 * Send call reads the settings again and creates a new MailMessage and SmtpClient. It then starts
 * SendAsync, passing a UserState that carries the message and an optional callback. When sending
 * finishes, client_SendCompleted disposes the message and then passes the result to the callback.
 * An exception thrown while building or starting the send is caught and dropped, and no callback
 * runs in that case.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Net.Mail;
using System.Net;
using System.Runtime.InteropServices;

namespace Alsario.NamaAlert.Extension.Model
{
    class SendMail
    {
        ISetting setting;

        public SendMail(ISetting setting)
        {
            this.setting = setting;
        }

        public void Send(string title, string body)
        {
            Send(title, body, null);
        }
        public void Send(string title, string body, Action<AsyncCompletedEventArgs> action)
        {
            MailMessage message = new MailMessage();
            try
            {
                // Encoding.GetEncoding throws for a name it does not know. Setting limits the
                // value to three names, and any throw here lands in the catch below.
                Encoding encoding = Encoding.GetEncoding(setting.TextEncoding);
                message.SubjectEncoding = encoding;
                message.BodyEncoding = encoding;

                message.From = new MailAddress(setting.FromMailAddress, "NamaAlert Mail-Plugin", encoding);
                // The recipient's display name is the address itself.
                message.To.Add(new MailAddress(setting.ToMailAddress, setting.ToMailAddress, encoding));
                message.Subject = title;
                message.Body = body;

                SmtpClient client = new SmtpClient();
                client.Host = setting.SmtpServer;
                client.Port = setting.SmtpPort;
                client.EnableSsl = setting.SmtpUseSsl;
                if (setting.SmtpUseAuth)
                {
                    // The password sits in unmanaged memory only briefly. ZeroFreeBSTR in the
                    // finally clears and frees it even if building the credential throws.
                    var passwordPtr = Marshal.SecureStringToBSTR(setting.SmtpPassword);
                    try
                    {
                        client.Credentials = new NetworkCredential(setting.SmtpUserName, Marshal.PtrToStringAuto(passwordPtr));
                    }
                    finally
                    {
                        Marshal.ZeroFreeBSTR(passwordPtr);
                    }
                }
                // A new client is created per call, so the handler is attached once for each send.
                client.SendCompleted += new SendCompletedEventHandler(client_SendCompleted);
                client.SendAsync(message, new UserState(message, action));
            }
            catch (System.Exception) { }
        }

        void client_SendCompleted(object sender, AsyncCompletedEventArgs e)
        {
            // The cast holds because the SendAsync call above always passes a UserState.
            var state = (UserState)e.UserState;
            state.Message.Dispose();
            // The one-argument Send overload passes null here, so the callback is optional.
            if (state.Action != null) state.Action(e);
        }

        class UserState
        {
            public MailMessage Message { get; private set; }
            public Action<AsyncCompletedEventArgs> Action { get; private set; }

            public UserState(MailMessage msg, Action<AsyncCompletedEventArgs> action)
            {
                Message = msg;
                Action = action;
            }
        }
    }
}
