/*
 * Builds the main board of chapter sheets from the chapter files found in the working directory,
 * keeps them ordered by notify date and then number, and writes their progress back when the
 * window closes. Window_Loaded reads every chapter through SheetPost. In reminder mode, chapters
 * not yet due wait in HiddenChapter until Expose_Click posts them. Editing runs an external editor
 * process whose exit code names the chapter to reload, and removal takes the sheet off the board
 * before deleting its files. A timer started at load makes every sheet recheck its date once the
 * day changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Media;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Shell;
using System.Windows.Threading;
using Microsoft.VisualBasic.FileIO;
using Paper;
using Paper.Basics;
using SELVEDEX;
using SELVEDEX.StorageIO;

namespace Shirase
{
    /// <summary>
    /// MainWindow.xaml の相互作用ロジック
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// Chapter numbers held back from the board in reminder mode because their notify date is
        /// after today; SheetPost fills it and Expose_Click drains it in first-in, first-out order.
        /// </summary>
        private readonly Queue<int> HiddenChapter = new();

        public MainWindow()
        {
            InitializeComponent();
            try
            {
                FileAttendant.PrepareDirectory(App.BinderPath);
            }
            catch (Exception ex)
            {
                // After this message the window is closed, but the constructor still carries on
                // and creates the timer below.
                MessageBox.Show("用件保存フォルダを準備できません。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
                Close();
            }

            // Rest reschedules itself on every tick for the next midnight. The first tick comes
            // from Start in Window_Loaded while Interval still holds its zero default, so that
            // tick only sets the real interval and the zero check skips DateCheck. Example: a tick
            // at 22:30:15 sets the interval to 1:29:45, and the tick at midnight sees hour 0 and
            // runs DateCheck on every sheet.
            Rest = new DispatcherTimer();
            Rest.Tick += (sender, e) =>
            {
                var timestamp = DateTime.Now;
                Rest.Stop();
                if (timestamp.Hour == 0 && Rest.Interval != TimeSpan.Zero)
                {
                    foreach (ChapterSheet sheet in Board.Children.OfType<ChapterSheet>())
                        sheet.DateCheck();
                }
                // On the last representable day, adding a day would overflow DateTime, so the
                // timer is left stopped.
                if (timestamp < DateTime.MaxValue.Date)
                {
                    Rest.Interval = timestamp.Date.AddDays(1) - timestamp;
                    Rest.Start();
                }
            };
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Title = My.Application.Info.Title;
            bool remindMode = false;
            string[] args = Environment.GetCommandLineArgs();
            // Every argument, including the executable path in the first slot, is compared
            // case-insensitively; any single match turns reminder mode on.
            foreach (string item in args)
            {
                remindMode |= item.Equals(CommandLineOptions.Remind, StringComparison.OrdinalIgnoreCase);
            }

            TaskbarItemInfo.ProgressValue = 0;
            TaskbarItemInfo.ProgressState = TaskbarItemProgressState.Indeterminate;
            // The file listing is lazy, so Count walks it once and the loop below walks it again.
            var chapters = Directory.EnumerateFiles(@".\", FileAttendant.ChapterSearchPattern);
            double total = chapters.Count(), loaded = 0;
            foreach (string chapterFile in chapters)
            {
                TaskbarItemInfo.ProgressValue = ++loaded / total;
                // The first ChapterNoDigits characters of the file name give the chapter number;
                // names that don't parse, and numbers at or above MaxChapter, are skipped. In
                // reminder mode, SheetPost holds back chapters that aren't due yet.
                if (int.TryParse(Path.GetFileName(chapterFile)[..Information.ChapterNoDigits], out int number) && number < Information.MaxChapter)
                    SheetPost(number, remindMode);
            }

            TaskbarItemInfo.ProgressState = TaskbarItemProgressState.None;
            if (remindMode)
            {
                // In reminder mode, an empty board means nothing is due, so the window closes at
                // once, with no sound, resume or timer.
                if (Board.Children.Count == 0)
                {
                    Close();
                    return;
                }

                // Held-back chapters make the Expose button appear so the user can still post
                // them.
                if (HiddenChapter.Count > 0)
                    Expose.Visibility = Visibility.Visible;

                try
                {
                    // A missing setting gives an empty path; any exception from creating or
                    // playing the player falls back to the system asterisk sound.
                    SoundPlayer player = new(System.Configuration.ConfigurationManager.AppSettings[App.ConfigKeyRemindingSound] ?? "");
                    player.Play();
                }
                catch (Exception)
                {
                    SystemSounds.Asterisk.Play();
                }
            }
            AppendEnable();

            string resumeSource = System.Configuration.ConfigurationManager.AppSettings[App.ConfigKeyWinResume];
            // A blank setting leaves the path null, so Recollect finds no file and returns false,
            // and Memorize writes nothing.
            Resume.WindowResumePath = string.IsNullOrWhiteSpace(resumeSource) ? null : Path.GetFullPath(resumeSource);
            // Without saved placement the window is forced to the Normal state.
            if (!Resume.Recollect(this))
                WindowState = WindowState.Normal;

            Rest.Start();
        }

        // Save window resume data on app exit.
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            Cursor = Cursors.Wait;
            // Rest is still null when the constructor closes the window before creating it.
            Rest?.Stop();
            Resume.Memorize(this);

            TaskbarItemInfo.ProgressValue = 0;
            TaskbarItemInfo.ProgressState = TaskbarItemProgressState.Normal;
            foreach (object item in Board.Children)
            {
                if (item is ChapterSheet sheet && sheet.Visibility == Visibility.Visible)
                {
                    // A sheet at its filled progress is finished. With no due date, its files are
                    // deleted permanently. With a due date, it is rolled over to notify on that
                    // date, with progress reset and its achievement count raised by one, wrapping
                    // to 0 at int.MaxValue. Unfinished sheets are written only if their progress
                    // changed since loading.
                    if (sheet.LatestProgress == sheet.FilledProgress)
                    {
                        if (sheet.DueDate == null)
                        {
                            // Cancel becomes true only when some file failed and the user chooses
                            // to abort closing; otherwise closing goes on with those files left
                            // behind.
                            e.Cancel = ChapterDelete(sheet.Number, RecycleOption.DeletePermanently, "終了を中断");
                        }
                        else
                        {
                            sheet.Note.NotifyDate = (DateTime)sheet.DueDate;
                            sheet.Note.TasksProgress = 0;
                            sheet.Note.Achievements = sheet.Note.Achievements < int.MaxValue
                                ? sheet.Note.Achievements + 1
                                : 0;
                            e.Cancel = NoteRewrite(sheet.Number, sheet.Note);
                        }
                    }
                    else if (sheet.LatestProgress != sheet.Note.TasksProgress)
                    {
                        sheet.Note.TasksProgress = sheet.LatestProgress;
                        e.Cancel = NoteRewrite(sheet.Number, sheet.Note);
                    }

                    // On cancel the loop stops with this sheet still visible, so a later close
                    // retries it. Each handled sheet is hidden so that a second close attempt
                    // skips it and doesn't, for example, raise Achievements twice.
                    if (e.Cancel) break;
                    sheet.Visibility = Visibility.Hidden;
                }
            }

            TaskbarItemInfo.ProgressState = TaskbarItemProgressState.None;
            Cursor = null;
        }

        private void Expose_Click(object sender, RoutedEventArgs e)
        {
            Cursor = Cursors.Wait;
            TaskbarItemInfo.ProgressState = TaskbarItemProgressState.Indeterminate;
            double total = HiddenChapter.Count;
            while (HiddenChapter.Count > 0)
            {
                int num = HiddenChapter.Dequeue();
                // Progress counts chapters already taken from the queue: with 4 queued, the first
                // pass shows 1/4 and the last 4/4.
                TaskbarItemInfo.ProgressValue = (total - HiddenChapter.Count) / total;
                // Posting with truncate false puts every held chapter on the board whatever its
                // date, sorted in among the others.
                SheetPost(num, false);
            }
            Expose.Visibility = Visibility.Hidden;
            TaskbarItemInfo.ProgressState = TaskbarItemProgressState.None;
            Cursor = null;
        }

        private void Append_Click(object sender, RoutedEventArgs e) => ChapterEdit(-1);

        private void ChapterSheet_Improve(object sender, SheetEventArgs e) => ChapterEdit(e.ChapterNo);

        private void ChapterSheet_Remove(object sender, SheetEventArgs e)
        {
            if (sender is ChapterSheet sheet)
            {
                SheetPeel(sheet);
                // The sheet is already off the board. Deletion to the Recycle Bin repeats for as
                // long as the user answers Yes to retry after a failure, and the sheet stays
                // removed even if the user gives up.
                do { } while (ChapterDelete(sheet.Number, RecycleOption.SendToRecycleBin, "再実行"));
                AppendEnable();
            }
        }

        /// <summary>
        /// Delete the work header file and its related files.
        /// </summary>
        /// <param name="number">Target work header number.</param>
        /// <param name="mode">RecycleOption flag whether to use the Recycle Bin.</param>
        /// <param name="post">Processing method in case of failure.</param>
        /// <returns>False if all files were deleted.</returns>
        private static bool ChapterDelete(int number, RecycleOption mode, string post)
        {
            List<string> errorFiles = new();
            // Files that don't exist are skipped without a message, so a partly missing chapter
            // still deletes cleanly; each failure is collected with its message for one combined
            // dialog.
            foreach (string fileName in FileAttendant.GetFileNames(number))
            {
                if (File.Exists(fileName))
                    try
                    {
                        FileSystem.DeleteFile(fileName, UIOption.OnlyErrorDialogs, mode);
                    }
                    catch (Exception ex)
                    {
                        errorFiles.Add($"・\"{fileName}\"\n「{ex.Message}」");
                    }
            }
            // The result is true only when at least one file failed and the user answers Yes;
            // answering No also returns false, so callers carry on as after success.
            return errorFiles.Count > 0 && MessageBox.Show("削除できない用件ファイルがありました。\n" + post + "しますか？\n\n" + string.Join("\n\n", errorFiles), Information.CaptionSerious, MessageBoxButton.YesNo, MessageBoxImage.Error) == MessageBoxResult.Yes;
        }

        /// <summary>
        /// Rewrite work valued data.
        /// </summary>
        /// <param name="number">Target work header number.</param>
        /// <param name="note">Target work valued data.</param>
        /// <returns>False if writing was successful.</returns>
        private static bool NoteRewrite(int number, Note note)
        {
            // Index 1 of the chapter's file names is the note file, the same one SheetPost reads
            // as a Note.
            string noteName = FileAttendant.GetFileNames(number)[1];
            try
            {
                UsefulXML.XmlSerializer(noteName, note);
                return false;
            }
            catch (Exception ex)
            {
                // Returns true only if the user chooses to abort closing, which Window_Closing
                // uses directly as its cancel flag.
                return MessageBox.Show($"作業事項に書き込めません。\n終了を中断しますか？\n\n対象：\n\"{Path.GetFileName(noteName)}\"\n\n詳細：\n{ex.Message}", Information.CaptionSerious, MessageBoxButton.YesNo, MessageBoxImage.Error) == MessageBoxResult.Yes;
            }
        }

        /// <summary>
        /// Display the work header.
        /// </summary>
        /// <param name="number">Target work header number.</param>
        /// <param name="truncate">True if it should be truncated.</param>
        private void SheetPost(int number, bool truncate)
        {
            // The names are used by index: 1 is read as the Note, 0 as the Memorandum, and 2 as
            // the flow document loaded into the sheet's Message. Missing files give default
            // objects without complaint; only files that exist but fail to load are listed as
            // broken.
            string[] filePath = FileAttendant.GetFileNames(number);
            List<string> broken = new();

            Note note = null;
            if (File.Exists(filePath[1]))
            {
                try { note = UsefulXML.XmlDeserializer<Note>(filePath[1]); }
                catch (Exception) { broken.Add(filePath[1]); }
            }
            note ??= new();
            // The note is read first, so a chapter that isn't due yet in reminder mode is queued
            // without reading its other files.
            if (truncate && note.NotifyDate > DateTime.Today)
            {
                HiddenChapter.Enqueue(number);
                return;
            }

            Memorandum memo = null;
            if (File.Exists(filePath[0]))
            {
                try { memo = UsefulXML.XmlDeserializer<Memorandum>(filePath[0]); }
                catch (Exception) { broken.Add(filePath[0]); }
            }
            memo ??= new();

            ChapterSheet chapSheet = new(number, note, memo);
            chapSheet.Improve += ChapterSheet_Improve;
            chapSheet.Remove += ChapterSheet_Remove;
            chapSheet.EntrustWheel += ChapterSheet_EntrustWheel;
            if (File.Exists(filePath[2]))
            {
                try { FileAttendant.FlowDocLoad(filePath[2], chapSheet.Message); }
                catch (Exception) { broken.Add(filePath[2]); }
            }
            if (broken.Count > 0)
            {
                chapSheet.AttentionInfo.ToolTip = $"書類に欠落または読み込み不良があります。\n\n該当ファイル：\n・\"{string.Join("\"\n・\"", broken)}\"";
                chapSheet.AttentionInfo.Visibility = Visibility.Visible;
            }

            // Finds the insertion point that keeps the board sorted by notify date, then by
            // chapter number, stepping over children that aren't chapter sheets. Example: with
            // sheets (day 1, #3) and (day 5, #1), a new (day 5, #2) passes the first because its
            // date is later, passes the second because the dates are equal and its number is
            // larger, and goes in at index 2.
            int endOfList = -1;
            ChapterSheet itemSheet;
            do
            {
                if (++endOfList >= Board.Children.Count)
                    break;
                itemSheet = Board.Children[endOfList] as ChapterSheet;
            } while (itemSheet == null || note.NotifyDate > itemSheet.Note.NotifyDate || (note.NotifyDate == itemSheet.Note.NotifyDate && chapSheet.Number > itemSheet.Number));
            Board.Children.Insert(endOfList, chapSheet);
        }

        private void SheetPeel(ChapterSheet sheet)
        {
            // Unhooking the handlers stops a removed sheet from calling back into the window.
            sheet.Improve -= ChapterSheet_Improve;
            sheet.Remove -= ChapterSheet_Remove;
            sheet.EntrustWheel -= ChapterSheet_EntrustWheel;
            Board.Children.Remove(sheet);
        }

        /// <summary>
        /// Enable the append button.
        /// </summary>
        private void AppendEnable() => Append.IsEnabled = Board.Children.Count < Information.MaxChapter;

        private async void ChapterEdit(int number)
        {
            // The value stays -1 when the editor can't be launched or exits with a code below
            // ExitCodeComplement, and then nothing is refreshed.
            int newly = -1;
            try
            {
                List<string> arguments = new();
                // A negative number asks the editor for a new chapter by passing no chapter
                // argument.
                if (number > -1)
                    arguments.Add($"{CommandLineOptions.Chapter}{number}");
                string path = System.Configuration.ConfigurationManager.AppSettings[App.ConfigKeyChapterEditor] ?? @"..\Kotozuke.exe";
                string join = string.Join(' ', arguments);
                using System.Diagnostics.Process process = System.Diagnostics.Process.Start(path, join);
                // Awaiting the exit keeps the window responsive while the editor is open.
                await process.WaitForExitAsync();
                // The exit code minus ExitCodeComplement is the chapter number to reload; for
                // instance, an exit code of ExitCodeComplement + 5 reloads chapter 5.
                newly = process.ExitCode - Information.ExitCodeComplement;
            }
            catch (Exception ex)
            {
                MessageBox.Show("言付けを開けません。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
            }

            if (newly > -1)
            {
                // Any sheet already showing that chapter is removed first, and the loop stops
                // right after removing it so that enumeration doesn't go on over the changed
                // collection.
                foreach (var elm in Board.Children)
                {
                    if (elm is ChapterSheet sheet && sheet.Number == newly)
                    {
                        SheetPeel(sheet);
                        break;
                    }
                }
                SheetPost(newly, false);
                AppendEnable();
                // The scroll offset is the summed height, plus top and bottom margins, of every
                // control above the new sheet, so the view lands on the sheet's top edge.
                double positionCount = 0;
                foreach (Control child in Board.Children.OfType<Control>())
                {
                    if (child is ChapterSheet sheet && sheet.Number == newly)
                        break;
                    positionCount += (child.Margin.Top + child.ActualHeight + child.Margin.Bottom);
                }
                BoardView.ScrollToVerticalOffset(positionCount);
            }
        }

        /// <summary>
        /// Each wheel event scrolls a fixed 48 units in the wheel's direction, whatever the size of
        /// the delta; a positive delta lowers the offset.
        /// </summary>
        private void ChapterSheet_EntrustWheel(object sender, MouseWheelEventArgs e) => BoardView.ScrollToVerticalOffset(BoardView.VerticalOffset - (48 * Math.Sign(e.Delta)));
    }
}
