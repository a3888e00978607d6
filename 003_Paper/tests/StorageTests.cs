/*
 * Checks the binder's file naming and folder setup, and that a memorandum and note written with
 * UsefulXML come back unchanged for each plan kind. Tests that touch the disk use a random
 * temporary folder or random file names and remove them in a finally block.
 */
using Paper;
using SELVEDEX.StorageIO;

namespace Paper.Tests;

public class StorageTests
{
    [Fact]
    public void GetFileNamesGivesFourDigitNamesInTheFixedOrder()
    {
        Assert.Equal(["0007memo.xml", "0007note.xml", "0007msg.xaml"], FileAttendant.GetFileNames(7));
        Assert.Equal("0999note.xml", FileAttendant.GetFileNames(999)[1]);
        // 999 is the last valid chapter; 1000 and negative numbers are refused before any name is
        // built.
        Assert.Throws<ArgumentOutOfRangeException>(() => FileAttendant.GetFileNames(1000));
        Assert.Throws<ArgumentOutOfRangeException>(() => FileAttendant.GetFileNames(-1));
    }

    [Fact]
    public void PrepareDirectoryCreatesTheBinderAndEntersIt()
    {
        // The binder sits inside a random folder, so deleting that parent afterwards removes
        // everything the test made.
        var binder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), FileAttendant.BinderName);
        var before = Directory.GetCurrentDirectory();
        try
        {
            FileAttendant.PrepareDirectory(binder);
            Assert.True(Directory.Exists(binder));
            Assert.Equal(binder, Directory.GetCurrentDirectory());
            // An existing folder is entered as it is.
            FileAttendant.PrepareDirectory(binder);
            Assert.Equal(binder, Directory.GetCurrentDirectory());
        }
        finally
        {
            // PrepareDirectory moved the process-wide current directory into the binder, so it is
            // put back before the folder is deleted.
            Directory.SetCurrentDirectory(before);
            Directory.Delete(Path.GetDirectoryName(binder)!, true);
        }
    }

    /// <summary>
    /// One plan of each kind, all with the same base date, so each derived type goes through the
    /// Plan-typed property.
    /// </summary>
    public static TheoryData<Plan> Plans => new()
    {
        new OncePlan { BaseDate = new DateTime(2100, 1, 31) },
        new IntervalPlan { BaseDate = new DateTime(2100, 1, 31), Interval = new Interval { Years = 1, Months = 2, Weeks = 3, Days = 4 }, StartingDate = Basics.StartingType.Achieved },
        new WeekAndDayPlan { BaseDate = new DateTime(2100, 1, 31), WeekAndDay = new WeekAndDay { Week = 0b10001, Day = 0b1000001 }, Adjust = -2 },
    };

    [Theory]
    [MemberData(nameof(Plans))]
    public void MemorandumAndNoteComeBackFromTheirFiles(Plan plan)
    {
        // The chapter 1 names get a random prefix and a temp-folder path, so runs do not share
        // files.
        var names = FileAttendant.GetFileNames(1).Select(name => Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + name)).ToArray();
        var memo = new Memorandum { AccentColor = "#FF8000", Tasks = ["買う", "払う"], Plan = plan };
        var note = new Note { NotifyDate = new DateTime(2100, 2, 3), TasksProgress = 0b10, Achievements = 5 };
        try
        {
            UsefulXML.XmlSerializer(names[0], memo);
            UsefulXML.XmlSerializer(names[1], note);
            var memoBack = UsefulXML.XmlDeserializer<Memorandum>(names[0]);
            var noteBack = UsefulXML.XmlDeserializer<Note>(names[1]);

            Assert.Equal(memo.AccentColor, memoBack.AccentColor);
            Assert.Equal(memo.Tasks, memoBack.Tasks);
            // The exact derived type must come back, not just Plan; ToString then compares the
            // kind-specific settings.
            Assert.IsType(plan.GetType(), memoBack.Plan);
            Assert.Equal(plan.BaseDate, memoBack.Plan.BaseDate);
            Assert.Equal(plan.ToString(), memoBack.Plan.ToString());
            Assert.Equal(note.NotifyDate, noteBack.NotifyDate);
            Assert.Equal(note.TasksProgress, noteBack.TasksProgress);
            Assert.Equal(note.Achievements, noteBack.Achievements);
        }
        finally
        {
            foreach (var name in names) File.Delete(name);
        }
    }
}
