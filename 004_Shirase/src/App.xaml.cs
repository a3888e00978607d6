/*
 * Allows only one running copy of the application and provides shared configuration keys and file
 * paths. At startup it creates a named semaphore; if that name already exists, it shows a notice
 * and shuts down. The semaphore is released on exit. The static properties derive a Startup-folder
 * shortcut path from the StartupName setting and a binder file path next to the executable.
 */
using System;
using System.IO;
using System.Configuration;
using System.Windows;
using System.Threading;
using SELVEDEX;
using Paper;

namespace Shirase
{
    /// <summary>
    /// App.xaml の相互作用ロジック
    /// </summary>
    public partial class App : Application
    {
        Semaphore semaphore;
        public const string ConfigKeyWinResume = @"WinResumePath";
        public const string ConfigKeyRemindingSound = @"RemindingSoundPath";
        public const string ConfigKeyChapterEditor = @"ChapterEditorPath";
        public const string ConfigKeyRefer = @"ReferPath";
        public const string ConfigKeyStartupName = @"StartupName";

        protected override void OnStartup(StartupEventArgs e)
        {
            bool init;
            // The semaphore name comes from the executable location, with backslashes swapped for
            // '|' because Windows reserves backslash in kernel object names for namespace
            // prefixes. init is true only when this call created the object.
            semaphore = new Semaphore(1, 1, My.Application.Info.Location.Replace('\\', '|'), out init);
            if (!init)
            {
                MessageBox.Show("稼働中です。\nタスクトレイを確認してください。", My.Application.Info.Title, MessageBoxButton.OK, MessageBoxImage.Information);
                Shutdown();
                return;
            }
            base.OnStartup(e);
        }
        protected override void OnExit(ExitEventArgs e)
        {
            base.OnExit(e);
            // The semaphore is never waited on, because its existence alone marks a running
            // instance, so disposing it here frees the name for the next launch.
            using (semaphore) { }
        }
        public static string StartupShortcutPath
        {
            get
            {
                var name = ConfigurationManager.AppSettings[ConfigKeyStartupName];
                // A blank setting gives null; a value of " Shirase " becomes Shirase.lnk inside
                // the user's Startup folder.
                return string.IsNullOrWhiteSpace(name)
                    ? null
                    : Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Startup), Path.ChangeExtension(name.Trim(), ".lnk"));
            }
        }
        public static string BinderPath => Path.Combine(My.Application.Info.DirectoryPath, FileAttendant.BinderName);
    }
}
