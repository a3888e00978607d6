/*
 * XML-serializable data for a chapter: Memorandum holds an accent colour, task texts and a
 * scheduling Plan, and Note holds a notification date, task progress and achievements. Plan is
 * abstract, and XmlInclude registers its three subclasses so the serializer can write and read the
 * concrete type. Each subclass computes its next date through NextDate and a display summary
 * through ToString. NextDate returns DateTime.MinValue when the plan's parameters are unusable and
 * DateTime.MaxValue when date arithmetic leaves the DateTime range.
 */
using Paper.Basics;
using System.Xml.Serialization;

namespace Paper
{
    #region Memorandum
    public class Memorandum
    {
        [XmlAttribute]
        public int Revision { get; set; }
        public const string AccentColorEmpty = "";
        public string AccentColor { get; set; } = AccentColorEmpty;
        public List<string> Tasks { get; set; } = new();
        /// <summary>
        /// The default is an IntervalPlan with an all-zero interval, whose NextDate returns
        /// DateTime.MinValue until an interval is set.
        /// </summary>
        public Plan Plan { get; set; } = new IntervalPlan();
    }
    #endregion

    #region Note
    public class Note
    {
        [XmlAttribute]
        public int Revision { get; set; }
        public DateTime NotifyDate { get; set; }
        public uint TasksProgress { get; set; }
        public int? Achievements { get; set; }
    }
    #endregion

    #region Plan

    #region Structs

    public struct Interval
    {
        [XmlAttribute]
        public int Years { get; set; }
        [XmlAttribute]
        public int Months { get; set; }
        [XmlAttribute]
        public int Weeks { get; set; }
        [XmlAttribute]
        public int Days { get; set; }
    }

    public struct WeekAndDay
    {
        [XmlAttribute]
        public byte Week { get; set; }
        [XmlAttribute]
        public byte Day { get; set; }
    }
    #endregion

    #region Classes

    [XmlInclude(typeof(OncePlan))]
    [XmlInclude(typeof(IntervalPlan))]
    [XmlInclude(typeof(WeekAndDayPlan))]
    public abstract class Plan
    {
        /// <summary>
        /// Defaults to the date the object is created; IntervalPlan uses its day of month to
        /// realign month and year steps.
        /// </summary>
        public DateTime BaseDate { get; set; } = DateTime.Today;
        public abstract DateTime? NextDate(DateTime start, bool first);
        public abstract override string ToString();
    }

    public class OncePlan : Plan
    {
        /// <summary>
        /// Use notification date as is, returns only first time.
        /// </summary>
        public override DateTime? NextDate(DateTime start, bool first)
        {
            // Gives the start date unchanged on the first call and null on any later call, so this
            // plan yields one date in total.
            return (first) ? start : null;
        }

        public override string ToString()
        {
            return ParameterCaption.RepetitionJp[Repetition.Once];
        }
    }

    public class IntervalPlan : Plan
    {
        public Interval Interval { get; set; }
        public StartingType StartingDate { get; set; }

        public override DateTime? NextDate(DateTime start, bool first)
        {
            // With no positive component the loop below could never advance, so MinValue marks the
            // interval as unusable.
            if (this.Interval.Years < 1
                && this.Interval.Months < 1
                && this.Interval.Weeks < 1 
                && this.Interval.Days < 1)
            {
                return DateTime.MinValue;
            }

            try
            {
                var writeDate = start;
                var today = DateTime.Today;

                // Weeks are folded into days, so 2 weeks and 3 days step by 17 days.
                var dayPart = this.Interval.Weeks * 7 + this.Interval.Days;
                // A start after today is returned as is, because the loop below does not run.
                if (today < start) today = start;
                // On a repeat call the target moves to tomorrow, so a date equal to today is
                // stepped past instead of returned again.
                if (!first) today = today.AddDays(1);
                // Steps from the start until it reaches the target; for example, a start of Jan 10
                // with a one-month interval and today Mar 5 passes Feb 10 and returns Mar 10.
                while (writeDate < today)
                {
                    writeDate = writeDate.AddYears(this.Interval.Years);
                    writeDate = writeDate.AddMonths(this.Interval.Months);
                    writeDate = writeDate.AddDays(dayPart);

                    // Alignment to the base date's day of month.
                    if (StartingDate == StartingType.Notice && dayPart == 0)
                    {
                        int day = writeDate.Day;
                        if (day != this.BaseDate.Day)
                        {
                            int lastDay = DateTime.DaysInMonth(writeDate.Year, writeDate.Month);
                            int addDay = (Math.Min(this.BaseDate.Day, lastDay)) - writeDate.Day;
                            writeDate = writeDate.AddDays(addDay);
                        }
                    }
                }
                return writeDate;
            }
            catch (ArgumentOutOfRangeException)
            {
                // Stepping past the largest DateTime throws, and MaxValue is returned in place of
                // a date.
                return DateTime.MaxValue;
            }
        }

        public override string ToString()
        {
            List<string> cmpList = new();
            if (this.Interval.Years > 0)
                cmpList.Add($"{this.Interval.Years}年");
            if (this.Interval.Months > 0)
                cmpList.Add($"{this.Interval.Months}ヵ月");
            if (this.Interval.Weeks > 0)
                cmpList.Add($"{this.Interval.Weeks}週間");
            if (this.Interval.Days > 0)
                cmpList.Add($"{this.Interval.Days}日");

            var sb = new System.Text.StringBuilder();
            if (cmpList.Count > 0)
            {
                // Positive components are joined in year, month, week, day order; with no positive
                // component, the invalid-interval text is written instead.
                sb.Append(string.Join("と ", cmpList));
                sb.AppendLine("毎");
            }
            else
                sb.AppendLine("※）更新間隔不正（※");
            // The base day is shown only when there is no week or day part, the same case in which
            // NextDate can realign dates.
            if (this.Interval.Weeks == 0 && this.Interval.Days == 0)
                sb.AppendLine($"・基準日：{this.BaseDate.Day}日");
            sb.Append($"・起算日：{ParameterCaption.StartingTypeJp[this.StartingDate]}");
            return sb.ToString();
        }
    }

    public class WeekAndDayPlan : Plan
    {
        public WeekAndDay WeekAndDay { get; set; }
        public int Adjust { get; set; }

        public override DateTime? NextDate(DateTime start, bool first)
        {
            // Week uses bits 0 to 4 for the 1st to 5th week of a month, and Day uses bits 0 to 6
            // for Sunday to Saturday. With either set empty the search below would never end, so
            // MinValue is returned.
            if ((this.WeekAndDay.Week & 0x1f) == 0 || (this.WeekAndDay.Day & 0x7f) == 0)
            {
                return DateTime.MinValue;
            }

            try
            {
                var writeDate = DateTime.Today;
                if (start > writeDate) writeDate = start;
                if (!first) writeDate = writeDate.AddDays(1);
                // (Day - 1) / 7 gives week 0 for days 1 to 7 and week 4 for days 29 to 31; for
                // example, Week 0b10 with Day 0b100 stops at the first Tuesday that falls on days
                // 8 to 14.
                while ((this.WeekAndDay.Week & 1 << (writeDate.Day - 1) / 7) == 0
                    || (this.WeekAndDay.Day & 1 << (int)writeDate.DayOfWeek) == 0)
                {
                    writeDate = writeDate.AddDays(1);
                }
                // Adjust shifts the matched date by whole days, and it may be negative, so the
                // result can fall before the search start.
                writeDate = writeDate.AddDays(this.Adjust);
                return writeDate;
            }
            catch (ArgumentOutOfRangeException)
            {
                return DateTime.MaxValue;
            }
        }

        public override string ToString()
        {
            var sb = new System.Text.StringBuilder();
            List<string> weekList = new(5){"一", "二", "三", "四", "五"};
            // Removing from the end leaves the indexes of the entries still to be checked
            // unchanged.
            for (int i = 4; i >= 0; i--)
            {
                if ((this.WeekAndDay.Week & 1 << i) == 0)
                    weekList.RemoveAt(i);
            }
            List<string> dayList = new(7) {"日", "月", "火", "水", "木", "金", "土"};
            for (int i = 6; i >= 0; i--)
            {
                if ((this.WeekAndDay.Day & 1 << i) == 0)
                    dayList.RemoveAt(i);
            }
            sb.Append((weekList.Count > 0 && dayList.Count > 0)
                ? $"第〔{string.Join(',', weekList)}〕〔{string.Join(',', dayList)}〕曜日"
                : "※）週曜不正（※");
            if (this.Adjust != 0)
                sb.Append($"\n・調整：{this.Adjust:+#;-#;0}日");
            return sb.ToString();
        }
    }
    #endregion
    #endregion
}
