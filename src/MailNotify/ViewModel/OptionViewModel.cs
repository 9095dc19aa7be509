/*
 * Exposes one Model.Setting to the option window and holds no values of its own, so each property
 * passes straight through; the class raises no change events, so a binding shows a setting changed
 * elsewhere only when it reads again.
 */
using System.Collections.Generic;
using System.Security;

namespace Alsario.NamaAlert.Extension.ViewModel
{
    /// <summary>
    /// Binds the option window to the setting: every value is read from and written straight
    /// through to Model.Setting.
    /// </summary>
    class OptionViewModel
    {
        Model.Setting setting;

        public OptionViewModel(Model.Setting setting)
        {
            this.setting = setting;
        }

        /// <summary>
        /// Builds a fresh three-name array on each read.
        /// </summary>
        public IList<string> Encodings { get { return new[] { "ISO-2022-JP", "Shift_JIS", "UTF-8" }; } }

        public string FromMailAddress { get { return setting.FromMailAddress; } set { setting.FromMailAddress = value; } }
        public string ToMailAddress { get { return setting.ToMailAddress; } set { setting.ToMailAddress = value; } }
        public string TextEncoding { get { return setting.TextEncoding; } set { setting.TextEncoding = value; } }
        public string SmtpServer { get { return setting.SmtpServer; } set { setting.SmtpServer = value; } }
        public int SmtpPort { get { return setting.SmtpPort; } set { setting.SmtpPort = value; } }
        public string SmtpUserName { get { return setting.SmtpUserName; } set { setting.SmtpUserName = value; } }
        /// <summary>
        /// Write-only: OptionWindow's PasswordChanged handler fills it from the PasswordBox, and
        /// nothing here can read the password back.
        /// </summary>
        public SecureString SmtpPassword { set { setting.SmtpPassword = value; } }
        public bool SmtpUseSsl { get { return setting.SmtpUseSsl; } set { setting.SmtpUseSsl = value; } }
    }
}
