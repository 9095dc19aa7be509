/*
 * Holds the mail plugin's settings and mirrors each change into the host's IPluginSettings store.
 * The constructor loads every value once, defaulting to port 25, SSL off and an empty password,
 * and coerces the encoding to one of three names. Each setter updates its field and then writes
 * the same value back under the same key, so the store matches what the getters return. The
 * password is kept in memory as a SecureString, but it is read from and written to the store as
 * plain text. TestSetting is an in-memory ISetting with no store behind it and no encoding check.
 */
using System.Text;
using System.Security;
using System.Runtime.InteropServices;

namespace Alsario.NamaAlert.Extension.Model
{
    /// <summary>
    /// This interface lets SendMail run against either the store-backed Setting or TestSetting.
    /// </summary>
    interface ISetting
    {
        string FromMailAddress { get; set; }
        string ToMailAddress { get; set; }
        string TextEncoding { get; set; }

        string SmtpServer { get; set; }
        int SmtpPort { get; set; }

        /// <summary>
        /// SmtpUseAuth has no setter because it is derived from the user name and password.
        /// </summary>
        bool SmtpUseAuth { get; }
        string SmtpUserName { get; set; }
        SecureString SmtpPassword { get; set; }
        bool SmtpUseSsl { get; set; }
    }

    class Setting : ISetting
    {
        IPluginSettings setting;

        public Setting(IPluginSettings setting)
        {
            this.setting = setting;

            this.fromMailAddress = setting.GetString("FromMailAddress");
            this.toMailAddress = setting.GetString("ToMailAddress");

            this.smtpPort = setting.GetInteger("SmtpPort", 25);

            this.textEncoding = setting.GetString("TextEncoding");
            // The comparison is exact and case-sensitive, so a stored "utf-8" in lower case falls
            // back to ISO-2022-JP.
            if (textEncoding != "Shift_JIS" && textEncoding != "UTF-8" && textEncoding != "ISO-2022-JP")
            {
                textEncoding = "ISO-2022-JP";
            }

            this.smtpServer = setting.GetString("SmtpServer");
            this.smtpUserName = setting.GetString("SmtpUserName");
            this.smtpPassword = new SecureString();
            // The password is copied character by character. The default "" yields an empty
            // SecureString of Length 0, which makes SmtpUseAuth false.
            foreach (char c in setting.GetString("SmtpPassword", "").ToCharArray())
            {
                this.smtpPassword.AppendChar(c);
            }
            this.smtpUseSsl = setting.GetBoolean("SmtpUseSsl", false);
        }

        /// <summary>
        /// Exposes the same store so that MailNotify can hand it to the host in
        /// RequestSaveSettings.
        /// </summary>
        public IPluginSettings PluginSettings { get { return this.setting; } }

        string fromMailAddress;
        public string FromMailAddress { get { return this.fromMailAddress; } set { this.fromMailAddress = value; setting.SetString("FromMailAddress", this.fromMailAddress); } }

        string toMailAddress;
        public string ToMailAddress { get { return this.toMailAddress; } set { this.toMailAddress = value; setting.SetString("ToMailAddress", this.toMailAddress); } }

        string textEncoding;
        public string TextEncoding
        {
            get
            {
                return this.textEncoding;
            }
            set
            {
                string encoding = value;
                // This applies the same rule as the constructor, so the store only ever receives
                // one of the three names.
                if (encoding != "Shift_JIS" && encoding != "UTF-8" && encoding != "ISO-2022-JP")
                {
                    encoding = "ISO-2022-JP";
                }
                this.textEncoding = encoding;
                setting.SetString("TextEncoding", encoding);
            }
        }

        string smtpServer;
        public string SmtpServer { get { return this.smtpServer; } set { this.smtpServer = value; setting.SetString("SmtpServer", this.smtpServer); } }

        int smtpPort;
        public int SmtpPort { get { return this.smtpPort; } set { this.smtpPort = value; setting.SetInteger("SmtpPort", this.smtpPort); } }

        /// <summary>
        /// Both parts must be non-empty. For example, user name "a" with an empty password gives
        /// false, so SendMail sets no credentials.
        /// </summary>
        public bool SmtpUseAuth { get { return SmtpUserName != "" && SmtpPassword.Length != 0; } }

        string smtpUserName;
        public string SmtpUserName { get { return this.smtpUserName; } set { this.smtpUserName = value; setting.SetString("SmtpUserName", this.smtpUserName); } }

        SecureString smtpPassword;
        public SecureString SmtpPassword
        {
            get
            {
                return this.smtpPassword;
            }
            set
            {
                this.smtpPassword = value;

                // The SecureString is decoded to a plain string for storage. The unmanaged copy is
                // zeroed and freed in the finally even if SetString throws.
                var passwordPtr = Marshal.SecureStringToBSTR(this.smtpPassword);
                try
                {
                    setting.SetString("SmtpPassword", Marshal.PtrToStringBSTR(passwordPtr));
                }
                finally
                {
                    Marshal.ZeroFreeBSTR(passwordPtr);
                }
            }
        }

        bool smtpUseSsl;
        public bool SmtpUseSsl { get { return this.smtpUseSsl; } set { this.smtpUseSsl = value; setting.SetBoolean("SmtpUseSsl", this.smtpUseSsl); } }
    }

    class TestSetting : ISetting
    {
        public string FromMailAddress { get; set; }
        public string ToMailAddress { get; set; }
        public string TextEncoding { get; set; }

        public string SmtpServer { get; set; }
        public int SmtpPort { get; set; }

        /// <summary>
        /// This repeats Setting's rule so that SendMail behaves the same with either
        /// implementation.
        /// </summary>
        public bool SmtpUseAuth { get { return SmtpUserName != "" && SmtpPassword.Length != 0; } }
        public string SmtpUserName { get; set; }
        public SecureString SmtpPassword { get; set; }
        public bool SmtpUseSsl { get; set; }
    }
}
