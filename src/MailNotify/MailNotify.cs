/*
 * Mails a notice about a live program when the host fires an alert. Initialize must run first. It
 * wraps the host's settings store in a Setting and builds a SendMail on that same object, and both
 * EditOptions and ExecuteAlert rely on them. EditOptions binds an option dialog to that Setting.
 * When the dialog is accepted, it raises RequestSaveSettings with the store so the host can
 * persist it. Of the declared events, only RequestSaveSettings is raised in this class.
 */
using System;
using System.Windows;

namespace Alsario.NamaAlert.Extension
{
    [Plugin("4e45bdce-527e-41d6-afc6-a80a4b909d78",
        HasAlertFunction = true,
        RequireLiveProgramNotify = LiveProgramNotify.LiveStartedAndClosed,
        HasEditableOptions = true)]
    public class MailNotify : IPlugin
    {
        #region Field
        private Model.Setting setting;
        private Model.SendMail sendMail;
        #endregion

        #region Event
        public event EventHandler<OpenUriEventArgs> RequestOpenUri;
        public event EventHandler<ShowAlertWindowEventArgs> RequestShowAlertWindow;
        public event EventHandler<Alsario.NamaAlert.Model.SystemMessageEventArgs> SendSystemMessage;
        public event EventHandler<SaveSettingsEventArgs> RequestSaveSettings;
        public event EventHandler<ShowBalloonTipEventArgs> RequestShowBalloonTip;
        #endregion

        #region Constructor
        public MailNotify()
        {
        }
        #endregion

        #region View
        public void Initialize(IPluginSettings pluginSettings)
        {
            setting = new Model.Setting(pluginSettings);
            sendMail = new Model.SendMail(setting);
        }

        public void EditOptions(Window dialogOwner)
        {
            View.OptionWindow window = new View.OptionWindow();
            ViewModel.OptionViewModel optionsModel = new ViewModel.OptionViewModel(setting);
            window.DataContext = optionsModel;
            // ShowDialog returns a nullable bool, and a null result counts as cancel, so the save
            // request is raised only on true.
            if (window.ShowDialog() ?? false)
            {
                // The args carry the store that Setting's setters write into, so the host receives
                // the values edited in the dialog.
                OnRequestSaveSettings(this, new SaveSettingsEventArgs(setting.PluginSettings));
            }
        }
        #endregion

        #region Action
        public void ExecuteAlert(Alsario.NamaAlert.Model.LiveProgram liveProgram)
        {
            // The subject is the title. The body is the URI, the content and the program's
            // ToString text, each separated by "\n". The call returns as soon as the send is
            // started.
            sendMail.Send(liveProgram.Title, liveProgram.Uri.ToString() + "\n" + liveProgram.Content + "\n" + liveProgram);
        }

        public void ExecuteAction(Alsario.NamaAlert.Model.LiveProgram liveProgram)
        {

        }

        public void ExecuteWhenLiveProgramStarted(Alsario.NamaAlert.Model.LiveProgram liveProgram)
        {
        }
        #endregion

        #region Event

        private void OnRequestSaveSettings(object sender, SaveSettingsEventArgs e)
        {
            // The null check covers the case where the host has not subscribed, which would
            // otherwise throw.
            if (RequestSaveSettings != null)
                RequestSaveSettings(sender, e);
        }
        #endregion
    }
}
