using System;
using CharmCommonMethod;
using Xunit;

/// <summary>
/// Checks DateDiff against one fixed span in every interval, and checks which key presses
/// InputNumberOnly lets through.
/// </summary>
public class BasicMethodTests
{
    [Fact]
    public void DateDiffCountsEachInterval()
    {
        var start = new DateTime(2020, 1, 1);
        // The end is 2021-02-04 05:07:09, because 2020 is a leap year and adds 366 days before the
        // remaining 34.
        var end = start.AddDays(400).AddHours(5).AddMinutes(7).AddSeconds(9);
        Assert.Equal(400L * 86400 + 5 * 3600 + 7 * 60 + 9, BasicMethod.DateDiff(BasicMethod.DateInterval.Second, start, end));
        Assert.Equal(400L * 1440 + 5 * 60 + 7, BasicMethod.DateDiff(BasicMethod.DateInterval.Minute, start, end));
        Assert.Equal(400L * 24 + 5, BasicMethod.DateDiff(BasicMethod.DateInterval.Hour, start, end));
        Assert.Equal(400L, BasicMethod.DateDiff(BasicMethod.DateInterval.Day, start, end));
        // The results count only whole units: 400 / 7 is 57 whole weeks, and January 2020 to
        // February 2021 is 13 months, which is 4 whole quarters and 1 year.
        Assert.Equal(57L, BasicMethod.DateDiff(BasicMethod.DateInterval.Week, start, end));
        Assert.Equal(13L, BasicMethod.DateDiff(BasicMethod.DateInterval.Month, start, end));
        Assert.Equal(4L, BasicMethod.DateDiff(BasicMethod.DateInterval.Quarter, start, end));
        Assert.Equal(1L, BasicMethod.DateDiff(BasicMethod.DateInterval.Year, start, end));
    }

    [Fact]
    public void InputNumberOnlyLetsDigitsAndBackspaceThrough()
    {
        foreach (char c in new[] { '7', '\b' })
        {
            var e = new System.Windows.Forms.KeyPressEventArgs(c);
            // A null sender is enough here; only e.Handled is checked, and it stays false for a
            // digit and for backspace.
            BasicMethod.InputNumberOnly(null, e);
            Assert.False(e.Handled);
        }
        var letter = new System.Windows.Forms.KeyPressEventArgs('a');
        BasicMethod.InputNumberOnly(null, letter);
        Assert.True(letter.Handled);
    }
}
