/*
 * Shows one note as a card with a checkbox per task, an accent stripe and date indicators. Each
 * task checkbox carries a single bit flag. Checking and unchecking update LatestProgress, and once
 * it equals FilledProgress the card asks its Plan for the next due date. DateCheck colours or
 * disables the card from the notify date held in Notify.DataContext. The card raises Improve and
 * Remove with its Number, and passes mouse-wheel input outward when its task list cannot scroll
 * further.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Navigation;
using System.Windows.Documents;
using System.Windows.Media.Effects;
using System.Diagnostics;
using System.Media;
using Paper;
using Paper.Basics;

namespace Shirase
{
    /// <summary>
    /// 札の情報と対話処理を担います。
    /// </summary>
    public partial class ChapterSheet : UserControl
    {
        public ChapterSheet(int number, Note note, Memorandum memo)
        {
            InitializeComponent();
            Number = number;
            Note = note;
            Plan = memo.Plan;

            // 水引き
            try
            { Mizuhiki.Fill = new SolidColorBrush((Color)ColorConverter.ConvertFromString(memo.AccentColor)); }
            catch (FormatException) { Mizuhiki.Visibility = Visibility.Hidden; }

            // tasks
            int taskCount = Math.Min(memo.Tasks.Count, Information.MaxTask);
            // Progress starts from the bits saved on the note, so previously ticked tasks are
            // restored below.
            LatestProgress = note.TasksProgress;
            if (taskCount > 0)
            {
                // All task bits set, e.g. 3 tasks gives 2^3 - 1 = 7 (binary 111).
                FilledProgress = (uint)(Math.Pow(2, taskCount) - 1);
                for (int i = 0; i < taskCount; i++)
                {
                    // Task i owns bit i: tasks 0, 1 and 2 get flags 1, 2 and 4.
                    uint flag = 1U << i;
                    CheckBox task = new() {
                        Content = memo.Tasks[i],
                        Tag = flag };
                    TaskChecker.Children.Add(task);
                    // The box is added before IsChecked is set, so it is already in the
                    // TaskChecker tree when the Checked event is raised.
                    task.IsChecked = (LatestProgress & flag) != 0;
                }
            }
            else
            {
                // With no registered tasks, a single placeholder box with bit 1 stands in, so one
                // tick completes the card.
                FilledProgress = 1;
                TaskChecker.Children.Add(new CheckBox {
                    Content = "了解",
                    Tag = 1U,
                    ToolTip = "無登録のため仮設しました。" });
            }
            // The notify date lives in Notify's DataContext, which DateCheck reads right after.
            Notify.DataContext = note.NotifyDate;
            DateCheck();

            // プラン表示
            PlanInfo.ToolTip = $"{memo.Plan}";
            // 周回表示
            if (note.Achievements is not null) PlanInfo.ToolTip += $"\n・周回：{note.Achievements}回";
        }
        /* イベント */

        // ev【改訂】********************************************
        private void Remake_Click(object sender, RoutedEventArgs e) => Improve?.Invoke(this, new SheetEventArgs(Number));

        // ev【梱包】********************************************
        private void Recycle_Click(object sender, RoutedEventArgs e)
        {
            // Discarding asks for confirmation first. Focus goes to the cancel button so a stray
            // key press does not discard.
            Approve.IsOpen = true;
            RecycleCancel.Focus();
            SystemSounds.Beep.Play();
        }

        // ev【中止】********************************************
        private void RecycleCancel_Click(object sender, RoutedEventArgs e) => Approve.IsOpen = false;

        // ev【廃棄】********************************************
        private void RecycleOK_Click(object sender, RoutedEventArgs e)
        {
            Approve.IsOpen = false;
            Remove?.Invoke(this, new SheetEventArgs(Number));
        }

        // ev【チェック ON】--------------------------
        private void TaskChecker_Checked(object sender, RoutedEventArgs e)
        {
            // 進捗に反映
            LatestProgress |= (uint)(((CheckBox)e.Source).Tag);
            // Completion means every task bit is set. Interval plans that restart from achievement
            // count from today; all other plans count from the stored notify date.
            if (LatestProgress == FilledProgress) // 全チェック
            {
                // ------ 告知日まで遡ったり今日から進めたり
                DateTime date = Plan is IntervalPlan ip && ip.StartingDate == StartingType.Achieved
                    ? DateTime.Today : Note.NotifyDate;
                // A wait cursor is shown while the plan computes the next date.
                Cursor = Cursors.Wait;
                DueDate = Plan.NextDate(date, false);
                Cursor = null;
                Due.Visibility = Visibility.Visible;
                // MinValue or MaxValue from NextDate means the next date fell outside the
                // calendar, so the due date is shown in crimson with a caution.
                if (DueDate == DateTime.MinValue || DueDate == DateTime.MaxValue)
                {
                    CautionInfo.ToolTip = "次回告示日がカレンダーの有効な範囲を逸脱します。\n完遂しても告知を継続できません。";
                    CautionInfo.Visibility = Visibility.Visible;
                    Due.Foreground = Brushes.Crimson;
                }
            }
        }

        // ev【チェック OFF】*------------------------
        private void TaskChecker_Unchecked(object sender, RoutedEventArgs e)
        {
            // Unticking hides the due date and clears only that box's bit, e.g. progress 7 with
            // tag 2 becomes 5.
            Due.Visibility = Visibility.Collapsed;
            LatestProgress &= ~(uint)(((CheckBox)e.Source).Tag);
        }

        // ev【スクロール】----------------------------
        /* ScrollViewer.PreviewMouseWheel */
        private void TaskList_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (sender is ScrollViewer sv)
            {
                // Because && binds tighter than ||, the event is handed outward when nothing can
                // scroll, when at the top and wheeling up (Delta > 0), or when at the bottom and
                // wheeling down. Setting Handled stops the inner viewer from consuming it.
                if (sv.ScrollableHeight == 0 || sv.VerticalOffset == 0 && e.Delta > 0 || sv.VerticalOffset == sv.ScrollableHeight && e.Delta < 0)
                {
                    EntrustWheel?.Invoke(this, e);
                    e.Handled = true;
                }
            }
        }

        /* ヘルパ */
        public int Number { get; set; }
        /// <summary>
        /// Bitmask of ticked tasks; its current value is readable through this property.
        /// </summary>
        public uint LatestProgress { get; private set; }
        public uint FilledProgress { get; }
        public Note Note { get; set; }  // 告知日を後で更新するため
        public Plan Plan { get; set; }  // 告知日を計算するために
        /// <summary>
        /// The due date is stored in Due's DataContext so the bound display shows it; it stays null
        /// until every task is ticked.
        /// </summary>
        public DateTime? DueDate
        {
            get => (DateTime?)Due.DataContext;
            private set => Due.DataContext = value;
        }

        public void DateCheck()
        {
            // 告知日
            if (Notify.DataContext is DateTime notify)
            {
                // Once plans skip the range check; other plans need a date strictly between
                // MinValue and MaxValue.Date.
                if (Plan is OncePlan || (
                    notify > DateTime.MinValue /* MinValueは来ない */
                    && notify < DateTime.MaxValue.Date /* MaxValueを越えると明確なエラーが発生するため回避 */
                ))
                {
                    // Past dates are pink, today is green-yellow, and future dates get no
                    // highlight or shadow.
                    SolidColorBrush color = notify.CompareTo(DateTime.Today) switch
                    {
                        < 0 => Brushes.Pink,
                        0 => Brushes.GreenYellow,
                        _ => null,
                    };

                    if (color is not null)
                    {
                        Notify.Background = color;
                        Effect = new DropShadowEffect
                        { Color = color.Color, ShadowDepth = 0, Opacity = 0.5 };
                    }
                }
                // 告知日の設定エラー
                else
                {
                    // A caution already raised by completing the tasks keeps its own message.
                    if (CautionInfo.Visibility == Visibility.Visible) return; // 警告が先に発された場合は無視する
                    CautionInfo.ToolTip = "告知の継続が不可能です。\n・告知日が終末日に到達\n・行程計画のパラメータが不正";
                    CautionInfo.Visibility = Visibility.Visible;
                    Notify.Foreground = Brushes.Crimson;
                    // Disabling the task panel keeps the card from being completed.
                    TaskChecker.IsEnabled = false; /* コードロックより見映えを優先 */
                }
            }
        }

        /* イべント */
        public event EventHandler<SheetEventArgs> Improve, Remove;
        public event EventHandler<MouseWheelEventArgs> EntrustWheel;
        // ev【転移】------------------------------
        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                var link = (Hyperlink)e.Source;
                // Shell execution lets the link open in its default handler; any failure is
                // reported in an error box instead of propagating.
                Process.Start(new ProcessStartInfo
                { FileName = link.NavigateUri.ToString(), UseShellExecute = true });
                e.Handled = true;
            }
            catch (Exception ex) { MessageBox.Show("リンクの展開に失敗しました。\n\n詳細：\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error); }
        }
    }
    /// <summary>
    /// Carries the card's Number as ChapterNo to Improve and Remove handlers.
    /// </summary>
    public class SheetEventArgs(int number) : EventArgs
    {
        public int ChapterNo { get; set; } = number;
    }
}
