/*
 * Checks DataHelper's column trimming and text formatting on small tables built by Table, whose
 * columns starting with d are decimal and the rest strings.
 */
using System;
using System.Data;
using System.Linq;
using EvnoTix;
using Xunit;

public class DataHelperTests
{
    static DataTable Table(params string[] columns)
    {
        var dt = new DataTable();
        foreach (var c in columns) dt.Columns.Add(c, c.StartsWith("d") ? typeof(decimal) : typeof(string));
        return dt;
    }

    [Fact]
    public void Trim0OnHandDropsZeroColumnsOnBothSides()
    {
        var dt = Table("a", "b", "c", "d3", "d4", "d5", "d6", "d7", "d8", "d9", "d10");
        // The data row is 0 in d3, d4, d6 and d7, and those columns go even though the last row
        // holds 9 in each.
        dt.Rows.Add("x", "y", "z", 0, 0, 1, 0, 0, 5, 5, 5);
        dt.Rows.Add("total", "", "", 9, 9, 9, 9, 9, 9, 9, 9);
        DataHelper.Trim0OnHand(dt);
        Assert.Equal("a b c d5 d8 d9 d10", string.Join(" ", dt.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
    }

    [Fact]
    public void TrimEmptyWilDropsOnlyAnEmptyWil()
    {
        var dt = Table("Wil");
        dt.Rows.Add("");
        DataHelper.TrimEmptyWil(dt);
        Assert.False(dt.Columns.Contains("Wil"));
        dt = Table("Wil");
        dt.Rows.Add("W1");
        DataHelper.TrimEmptyWil(dt);
        Assert.True(dt.Columns.Contains("Wil"));
    }

    [Fact]
    public void TrimDot00AndCssAlign()
    {
        // The trailing space and .00 go; a nonzero fraction stays.
        Assert.Equal("12", "12.00 ".TrimDot00());
        Assert.Equal("1.50", "1.50".TrimDot00());
        // A decimal column aligns right; a string type gets no class.
        Assert.Equal("right", Table("d").Columns[0].CssAlign());
        Assert.Equal("", typeof(string).CssAlign());
    }
}
