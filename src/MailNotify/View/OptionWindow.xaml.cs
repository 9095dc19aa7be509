using System.Windows;
using System.Windows.Controls;

namespace Alsario.NamaAlert.Extension.View
{
    /// <summary>
    /// Edits the mail settings through ViewModel.OptionViewModel; OK closes it with a true result.
    /// </summary>
    public partial class OptionWindow : Window
    {
        public OptionWindow()
        {
            InitializeComponent();
        }

        void OkButton_Click(object sender, RoutedEventArgs e)
        {
            DialogResult = true;
        }

        // A PasswordBox offers no binding, so the password is handed to the view model here.
        void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            ((ViewModel.OptionViewModel)DataContext).SmtpPassword = ((PasswordBox)sender).SecurePassword;
        }
    }
}
