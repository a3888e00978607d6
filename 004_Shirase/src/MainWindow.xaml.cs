/*
 * Runs the window's hamburger menu, which can add or remove a startup-folder shortcut that
 * launches the app in reminder mode, show the about window, and quit. Also defines ResumeManager,
 * which saves and restores the window's placement as XML. Window_Loaded sets its path and calls
 * Recollect, and Window_Closing calls Memorize. The WindowResume kept by Recollect lets Memorize
 * skip a write when nothing changed.
 */
using System;
using System.Configuration;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;
using SELVEDEX;
using SELVEDEX.StorageIO;
using Paper;
using Paper.Basics;
using System.Windows.Threading;

namespace Shirase
{
    /// <summary>
    /// MainWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>
        /// Shared with the load and close handlers, which set its path and call Recollect and
        /// Memorize.
        /// </summary>
        private readonly ResumeManager Resume = new();
        /// <summary>
        /// Created in the constructor and restarted each midnight by its own Tick handler.
        /// </summary>
        private readonly DispatcherTimer Rest;

        private void Hamburger_Click(object sender, RoutedEventArgs e)
        {
            ContextMenu cm = ((Button)sender).ContextMenu;
            cm.IsOpen = !cm.IsOpen;
        }

        /// <summary>
        /// Enable the reminder shortcut button only if there is a startup folder.
        /// </summary>
        private void Hamburger_Opened(object sender, RoutedEventArgs e)
        {
            // A null shortcut path disables the menu item; otherwise the check mark shows whether
            // the shortcut file exists at the moment the menu opens.
            if (App.StartupShortcutPath is not string shortcutPath)
            {
                WakeRemind.IsEnabled = false;
            }
            else
            {
                WakeRemind.IsEnabled = true;
                if (File.Exists(shortcutPath))
                {
                    WakeRemind.IsChecked = true;
                    WakeRemind.ToolTip = "スタートアップ フォルダからショートカットを削除します。";
                }
                else
                {
                    WakeRemind.IsChecked = false;
                    WakeRemind.ToolTip = "スタートアップ フォルダにショートカットを作成します。";
                }
            }
        }

        /// <summary>
        /// Create or delete reminder shortcut. It is assumed that the buttons are enabled.
        /// </summary>
        private void WakeRemind_Click(object sender, RoutedEventArgs e)
        {
            string shortcutPath = App.StartupShortcutPath;
            // The shortcut targets this program's location with its extension changed to .exe, and
            // an existing shortcut is compared against the same path.
            string target = Path.ChangeExtension(My.Application.Info.Location, ".exe");
            if (shortcutPath != null)
            {
                string verb = "";
                try
                {
                    using Shortcut link = new(shortcutPath);
                    // An empty target path is taken to mean no shortcut exists yet, so one is
                    // created that passes the Remind option. The action depends on the file, not
                    // on the menu item's check state.
                    if (string.IsNullOrEmpty(link.TargetPath))
                    {
                        verb = "作成";
                        link.Create(target, CommandLineOptions.Remind, null, "", 1, "告知モードで起動します。", null);
                    }
                    else if (link.TargetPath == target)
                    {
                        verb = "削除";
                        File.Delete(shortcutPath);
                    }
                    else
                    {
                        // A shortcut of the same name that points elsewhere is left in place and
                        // only reported.
                        _ = MessageBox.Show($"スタートアップに登録されているショートカットは、本アプリケーションのものではありません。\n削除を中止します。\n\n他のアプリケーションと名前が重複している可能性が有ります。\n[ショートカット]\n\"{shortcutPath}\"\n[リンク先]\n\"{link.TargetPath}\"", Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                }
                catch (Exception ex)
                {
                    // verb names the step that failed and is still empty if opening the shortcut
                    // itself threw.
                    _ = MessageBox.Show("ショートカットの" + verb + "に失敗しました。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        private void About_Click(object sender, RoutedEventArgs e)
        {
            BitmapImage icon = new(new Uri(@"pack://application:,,,/Resources/icon_C2B_00.ico"));
            Uri referLink;
            try
            {
                string referPath = ConfigurationManager.AppSettings[App.ConfigKeyRefer];
                // An absolute URI is used as it is. Otherwise, a non-blank path with valid
                // characters becomes a full file path. Anything else leaves referLink null from
                // TryCreate, so the about window gets no link.
                if (!Uri.TryCreate(referPath, UriKind.Absolute, out referLink) && !string.IsNullOrWhiteSpace(referPath) && referPath.IndexOfAny(Path.GetInvalidPathChars()) == -1)
                    referLink = new(Path.GetFullPath(referPath));
            }
            catch (Exception ex)
            {
                MessageBox.Show("参照先のパスが不正です。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
                referLink = null;
            }
            new AboutWindow(icon, My.Application.Info.Title, My.Application.Info.Version, My.Application.Info.Copyright, My.Application.Info.CompanyName, referLink, Orientation.Vertical).ShowDialog(this);
        }

        private void Quit_Click(object sender, RoutedEventArgs e) => Close();
    }

    public class ResumeManager
    {
        public string WindowResumePath { get; set; }

        private WindowResume WinResume; 

        /// <summary>
        /// Write the Window data to the XML file.
        /// </summary>
        /// <param name="source">An instance of Window.</param>
        public void Memorize(Window source)
        {
            // Nothing is saved when no path was configured.
            if (!string.IsNullOrWhiteSpace(WindowResumePath))
            {
                Rect bound = new(source.Left, source.Top, source.Width, source.Height);
                WinResume ??= new();
                // A write happens only when the file is missing or the state or bounds differ from
                // those last loaded or saved.
                if (!File.Exists(WindowResumePath) || source.WindowState != WinResume.State || bound != WinResume.Bound)
                {
                    // Minimized is stored as Normal, so the next start never opens minimized.
                    WinResume.State = source.WindowState == WindowState.Minimized ? WindowState.Normal : source.WindowState;
                    WinResume.Bound = bound;
                    try
                    {
                        string folder = Path.GetDirectoryName(WindowResumePath);
                        // The parent folder is created first when needed, since the resume path
                        // may point into a folder that doesn't exist yet.
                        if (folder is not null && !Directory.Exists(folder))
                            _ = Directory.CreateDirectory(folder);
                        UsefulXML.XmlSerializer(WindowResumePath, WinResume);
                    }
                    catch (Exception ex)
                    {
                        _ = MessageBox.Show("Windowの状態を保存できません。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }
        }

        /// <summary>
        /// Read window information from an XML file and place it on the screen.
        /// </summary>
        /// <param name="target">An instance of Window.</param>
        /// <returns>False if the environment was not set up due to an exception.</returns>
        public bool Recollect(Window target)
        {
            bool set = false;
            // File.Exists returns false for a null path, so with no configured path this returns
            // false without reading anything.
            if (File.Exists(WindowResumePath))
                try
                {
                    // The loaded object is kept in WinResume so a later Memorize can compare
                    // against it.
                    WinResume = UsefulXML.XmlDeserializer<WindowResume>(WindowResumePath);
                    if (WinResume != null)
                    {
                        target.Left = WinResume.Bound.Left;
                        target.Top = WinResume.Bound.Top;
                        target.Width = WinResume.Bound.Width;
                        target.Height = WinResume.Bound.Height;
                        target.WindowState = WinResume.State;
                        set = true;
                    }
                }
                catch (Exception ex)
                {
                    _ = MessageBox.Show("Windowの状態を復元できません。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
                }
            return set;
        }

        /// <summary>
        /// Plain settable properties let the XML serializer round-trip the state and bounds.
        /// </summary>
        public class WindowResume
        {
            public WindowState State { get; set; }
            public Rect Bound { get; set; }
        }
    }
}
