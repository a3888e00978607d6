/*
 * Constants, command-line option strings, scheduling enums and Japanese display captions shared
 * across the program; the plan classes' ToString methods read the caption dictionaries for their
 * summaries.
 */
namespace Paper.Basics
{
    public class Information
    {
        /// <summary>
        /// Four digits is the width of a chapter prefix; it matches the "D4" format in
        /// FileAttendant.GetFileNames and the count of '?' in its search pattern, and MaxChapter
        /// 1000 keeps every valid number (0 to 999) within that width.
        /// </summary>
        public const int ChapterNoDigits = 4;
        public const int MaxChapter = 1000;
        public const int MaxTask = 32;

        public const int MinYMWDs = 0;
        public const int MaxYMWDs = 99;

        public const int ExitCodeComplement = 1;

        public const string CaptionSerious = "報勢家の一大事";
    }

    public class CommandLineOptions
    {
        public const string Remind = "/remind";
        public const string Chapter = "/chapter=";
    }

    public enum StartingType: byte
    {
        Notice,
        Achieved
    }

    public enum Repetition: byte
    {
        Once,
        YMWDs,
        WeekAndDay
    }

    public class ParameterCaption
    {
        /// <summary>
        /// Each Repetition value has an entry here, so the indexer lookup in OncePlan.ToString
        /// cannot miss.
        /// </summary>
        public static readonly Dictionary<Repetition, string> RepetitionJp = new()
        {
            {Repetition.Once, "1回限り" },
            {Repetition.YMWDs, "年月週日数" },
            {Repetition.WeekAndDay, "週曜指定" }
        };

        public static readonly Dictionary<StartingType, string> StartingTypeJp = new()
        {
            {StartingType.Notice, "告知日" },
            {StartingType.Achieved, "完遂日" },
        };
    }
}
