/*
 * Checks how each of the three plan kinds picks its next date and writes its caption, using fixed
 * dates far ahead and dates counted from today. Each test builds a plan, calls NextDate with a
 * start and a flag marking the first computation, and compares the result. Plans that cannot
 * produce a date are expected to return DateTime.MinValue and a caption starting with a warning.
 */
using Paper;
using Paper.Basics;

namespace Paper.Tests;

public class PlanTests
{
    private static readonly DateTime Start = new(2100, 1, 11); // a Monday, in the second week

    [Fact]
    public void OncePlanGivesTheStartOnlyTheFirstTime()
    {
        // With the first flag set, a once-only plan gives the start itself; on any later call it
        // gives null, so nothing follows.
        var plan = new OncePlan();
        Assert.Equal(Start, plan.NextDate(Start, true));
        Assert.Null(plan.NextDate(Start, false));
        Assert.Equal("1回限り", plan.ToString());
    }

    [Fact]
    public void IntervalPlanStepsFromThePastStartToTodayOrLater()
    {
        // Only weeks are set, so each step is seven days; the start lies ten days back to show
        // stepping through past dates.
        var plan = new IntervalPlan { Interval = new Interval { Weeks = 1 } };
        var start = DateTime.Today.AddDays(-10);
        // -10, -3, then +4: the first step on or after today.
        Assert.Equal(DateTime.Today.AddDays(4), plan.NextDate(start, true));
        // Not first: a date equal to today is skipped.
        Assert.Equal(DateTime.Today.AddDays(7), plan.NextDate(DateTime.Today, false));
    }

    [Fact]
    public void IntervalPlanKeepsTheBaseDayAtAMonthsEndOnlyForNotice()
    {
        var plan = new IntervalPlan
        {
            Interval = new Interval { Months = 1 },
            BaseDate = new DateTime(2100, 1, 31),
            StartingDate = StartingType.Notice,
        };
        // With Notice, a month step from the 31st is clipped to February's 28th, and the next step
        // returns to the base day 31.
        Assert.Equal(new DateTime(2100, 2, 28), plan.NextDate(new DateTime(2100, 1, 31), false));
        Assert.Equal(new DateTime(2100, 3, 31), plan.NextDate(new DateTime(2100, 2, 28), false));
        Assert.Equal(string.Join(Environment.NewLine, "1ヵ月毎", "・基準日：31日", "・起算日：告知日"), plan.ToString());

        plan.StartingDate = StartingType.Achieved;
        // With Achieved, the step counts from the clipped day, so the 28th carries on into March.
        Assert.Equal(new DateTime(2100, 3, 28), plan.NextDate(new DateTime(2100, 2, 28), false));
    }

    [Fact]
    public void IntervalPlanMarksAnEmptyIntervalAndTheCalendarsEnd()
    {
        var empty = new IntervalPlan();
        // An interval of all zeros cannot advance, so NextDate gives DateTime.MinValue as a
        // marker.
        Assert.Equal(DateTime.MinValue, empty.NextDate(Start, false));
        Assert.StartsWith("※）更新間隔不正（※", empty.ToString());

        var yearly = new IntervalPlan { Interval = new Interval { Years = 1, Days = 2 } };
        // A yearly step past the calendar's end gives DateTime.MaxValue rather than an overflow.
        Assert.Equal(DateTime.MaxValue, yearly.NextDate(DateTime.MaxValue.Date.AddDays(-1), false));
        // With days in the interval the base day is not shown.
        Assert.Equal(string.Join(Environment.NewLine, "1年と 2日毎", "・起算日：告知日"), yearly.ToString());
    }

    [Fact]
    public void WeekAndDayPlanMatchesWeekAndWeekdayThenAdjusts()
    {
        // Second week (bit 1), Monday (bit 1), one day earlier.
        var plan = new WeekAndDayPlan { WeekAndDay = new WeekAndDay { Week = 0b10, Day = 0b10 }, Adjust = -1 };
        Assert.Equal(new DateTime(2100, 1, 10), plan.NextDate(new DateTime(2100, 1, 1), true));
        // The match is taken on the unadjusted Monday, so starting on that Monday still yields it,
        // shifted to the day before the start.
        Assert.Equal(new DateTime(2100, 1, 10), plan.NextDate(Start, true));
        // Not first: the start itself is skipped, so the second Monday of February.
        Assert.Equal(new DateTime(2100, 2, 7), plan.NextDate(Start, false));
        Assert.Equal("第〔二〕〔月〕曜日\n・調整：-1日", plan.ToString());
    }

    [Fact]
    public void WeekAndDayPlanMarksAnEmptyMask()
    {
        var plan = new WeekAndDayPlan { WeekAndDay = new WeekAndDay { Week = 0b1, Day = 0 } };
        // A week bit with no weekday bits can never match, so the result is DateTime.MinValue.
        Assert.Equal(DateTime.MinValue, plan.NextDate(Start, true));
        Assert.Equal("※）週曜不正（※", plan.ToString());
    }
}
