using SELVEDEX.UsefulControls;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Paper
{
    public partial class AboutWindow : Window
    {
        public AboutWindow(
            ImageSource icon,
            string title,
            Version? version,
            string copyright,
            string company,
            Uri? link,
            Orientation orientation)
            : base()
        {
            this.InitializeComponent();
            this.Profile.Fill(icon, title, version, copyright, company, link);
            this.Profile.Orientation = orientation;
        }

        public bool? ShowDialog(Window owner)
        {
#pragma warning disable CS8601
            this.Owner = owner;
#pragma warning restore CS8601
            return this.ShowDialog();
        }

        #region ProfileFill
        /// <summary>
        /// Refills the details after construction and leaves the orientation set in the constructor
        /// unchanged.
        /// </summary>
        public void ProfileFill(
            ImageSource icon,
            string title,
            Version? version,
            string copyright,
            string company,
            Uri? link)
        {
            this.Profile.Fill(icon, title, version, copyright, company, link);
        }
        #endregion
    }
}
