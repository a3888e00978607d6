using Paper;
using Paper.Basics;
using SELVEDEX.StorageIO;
using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace Kotozuke;

/// <summary>
/// One chapter's editor: loads chapter N from the binder, saves it back and ends with exit code
/// N + Information.ExitCodeComplement, which Shirase's ChapterEdit turns back into N.
/// </summary>
public partial class MainWindow : Window
{
    private int Number;
    private string[] FileNames = [];
    private Memorandum Memo = new();
    private Note Note = new();

    /// <summary>
    /// The plan read from the memorandum file; null for a new chapter.
    /// </summary>
    private Plan? LoadedPlan;

    public MainWindow()
    {
        InitializeComponent();
        Title = SELVEDEX.My.Application.Info.Title;
        PlanKind.ItemsSource = ParameterCaption.RepetitionJp;
        StartingDate.ItemsSource = ParameterCaption.StartingTypeJp;
        foreach (var box in new[] { Years, Months, Weeks, Days })
        {
            box.Minimum = Information.MinYMWDs;
            box.Maximum = Information.MaxYMWDs;
        }
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            FileAttendant.PrepareDirectory(App.BinderPath);
            Number = ChapterNumber();
            FileNames = FileAttendant.GetFileNames(Number);
            if (File.Exists(FileNames[0]))
            {
                Memo = UsefulXML.XmlDeserializer<Memorandum>(FileNames[0]);
                LoadedPlan = Memo.Plan;
            }
            Note = File.Exists(FileNames[1])
                ? UsefulXML.XmlDeserializer<Note>(FileNames[1])
                : new Note { NotifyDate = DateTime.Today };
            FileAttendant.FlowDocLoad(FileNames[2], Message);
        }
        catch (Exception ex)
        {
            // Nothing was saved, so the app ends with exit code 0: nothing to refresh.
            MessageBox.Show("用件を開けません。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
            Close();
            return;
        }

        Title += $" {Number:D4}";
        NotifyDate.SelectedDate = Note.NotifyDate;
        AccentColor.Text = Memo.AccentColor;
        Tasks.Text = string.Join(Environment.NewLine, Memo.Tasks);
        StartingDate.SelectedValue = StartingType.Notice;
        switch (Memo.Plan)
        {
            case IntervalPlan plan:
                PlanKind.SelectedValue = Repetition.YMWDs;
                Years.Value = plan.Interval.Years;
                Months.Value = plan.Interval.Months;
                Weeks.Value = plan.Interval.Weeks;
                Days.Value = plan.Interval.Days;
                StartingDate.SelectedValue = plan.StartingDate;
                break;
            case WeekAndDayPlan plan:
                PlanKind.SelectedValue = Repetition.WeekAndDay;
                SetBits(WeekBits, plan.WeekAndDay.Week);
                SetBits(DayBits, plan.WeekAndDay.Day);
                Adjust.Value = plan.Adjust;
                break;
            default:
                PlanKind.SelectedValue = Repetition.Once;
                break;
        }
    }

    /// <summary>
    /// The number given by /chapter=N, else the lowest number none of whose files exist.
    /// </summary>
    private static int ChapterNumber()
    {
        foreach (string item in Environment.GetCommandLineArgs())
        {
            if (item.StartsWith(CommandLineOptions.Chapter, StringComparison.OrdinalIgnoreCase))
                return int.Parse(item[CommandLineOptions.Chapter.Length..]);
        }
        for (int number = 0; number < Information.MaxChapter; number++)
        {
            if (!FileAttendant.GetFileNames(number).Any(File.Exists))
                return number;
        }
        throw new InvalidOperationException($"用件は{Information.MaxChapter}件までです。空いている番号がありません。");
    }

    private void PlanKind_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        IntervalPanel.Visibility = PlanKind.SelectedValue is Repetition.YMWDs ? Visibility.Visible : Visibility.Collapsed;
        WeekAndDayPanel.Visibility = PlanKind.SelectedValue is Repetition.WeekAndDay ? Visibility.Visible : Visibility.Collapsed;
    }

    /// <summary>
    /// The boxes of a panel stand for the bits from bit 0 up, in their order.
    /// </summary>
    private static void SetBits(Panel panel, byte bits)
    {
        var boxes = panel.Children.OfType<CheckBox>().ToList();
        for (int i = 0; i < boxes.Count; i++)
            boxes[i].IsChecked = (bits & 1 << i) != 0;
    }

    private static byte GetBits(Panel panel)
    {
        var boxes = panel.Children.OfType<CheckBox>().ToList();
        int bits = 0;
        for (int i = 0; i < boxes.Count; i++)
            if (boxes[i].IsChecked == true) bits |= 1 << i;
        return (byte)bits;
    }

    private void Save_Click(object sender, RoutedEventArgs e)
    {
        DateTime notify = NotifyDate.SelectedDate ?? DateTime.Today;
        Plan plan = PlanKind.SelectedValue switch
        {
            Repetition.YMWDs => new IntervalPlan
            {
                Interval = new Interval { Years = (int)Years.Value, Months = (int)Months.Value, Weeks = (int)Weeks.Value, Days = (int)Days.Value },
                StartingDate = (StartingType)StartingDate.SelectedValue,
            },
            Repetition.WeekAndDay => new WeekAndDayPlan
            {
                WeekAndDay = new WeekAndDay { Week = GetBits(WeekBits), Day = GetBits(DayBits) },
                Adjust = (int)Adjust.Value,
            },
            _ => new OncePlan(),
        };
        // The day that monthly and yearly plans keep to: a loaded plan of the same kind keeps
        // its own, a plan made here takes the notify date.
        plan.BaseDate = LoadedPlan?.GetType() == plan.GetType() ? LoadedPlan.BaseDate : notify;

        Memo.AccentColor = AccentColor.Text.Trim();
        Memo.Tasks = Tasks.Text.Split('\n', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
            .Take(Information.MaxTask).ToList();
        Memo.Plan = plan;
        // The note keeps the progress and achievements it had.
        Note.NotifyDate = notify;
        try
        {
            UsefulXML.XmlSerializer(FileNames[0], Memo);
            UsefulXML.XmlSerializer(FileNames[1], Note);
            FileAttendant.FlowDocSave(FileNames[2], Message);
        }
        catch (Exception ex)
        {
            MessageBox.Show("用件を保存できません。\n\n" + ex.Message, Information.CaptionSerious, MessageBoxButton.OK, MessageBoxImage.Error);
            return;
        }
        Application.Current.Shutdown(Number + Information.ExitCodeComplement);
    }
}
