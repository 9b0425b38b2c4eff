/*
 * Exercises the rainfall bridge with xUnit: fixed-width daily records, hour stamps, agency XML
 * responses, annual start offsets, and how the entry point exits when the licence check fails.
 * Each test builds its input inline. Only the last test touches the disk and process environment,
 * using a fresh temp folder that it deletes afterwards.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Xunit;

public class RainfallBridgeTests {
    /// <summary>
    /// Builds one fixed-width record: the date, then 24 hourly fields, each right-aligned to six
    /// characters, with "0.0" for hours not given. For example, an eight-character date plus 24 × 6
    /// gives 152 characters.
    /// </summary>
    static string DatLine(string date, params string[] hours) {
        return date + string.Concat(Enumerable.Range(0, 24).Select(i => (i < hours.Length ? hours[i] : "0.0").PadLeft(6)));
    }

    [Fact]
    public void ParseDatDropsBadDuplicateAndNegativeDays() {
        // The records are one valid day, a date given twice, a negative hour, a line cut to 100
        // characters and a non-record. Only the first day may survive, so both copies of the
        // duplicate are dropped too.
        string text = string.Join("\r\n", new[] {
            DatLine("20200101", "1.5", "2"),
            DatLine("20200102"), DatLine("20200102"),
            DatLine("20200103", "-1"),
            DatLine("20200104").Substring(0, 100),
            "garbage"
        });
        Dictionary<DateTime, RainfallBridge.Day> days = RainfallBridge.ParseDat(Encoding.ASCII.GetBytes(text));
        Assert.Equal(new[] { new DateTime(2020, 1, 1) }, days.Keys.ToArray());
        Assert.Equal(1.5m, days[new DateTime(2020, 1, 1)].Values[0]);
        Assert.Equal("AWS", days[new DateTime(2020, 1, 1)].Source);
    }

    [Fact]
    public void HourStampMapsHourZeroToTheDayBefore() {
        DateTime date; int hour;
        // Hour "00" counts as hour 24 of the previous day. Hour 25, or a stamp with no hour, is
        // rejected.
        Assert.True(RainfallBridge.HourStamp("2020-01-02 00", out date, out hour));
        Assert.Equal(new DateTime(2020, 1, 1), date);
        Assert.Equal(24, hour);
        Assert.False(RainfallBridge.HourStamp("2020010225", out date, out hour));
        Assert.False(RainfallBridge.HourStamp("20200101", out date, out hour));
    }

    [Fact]
    public void ParseOfficialReadsAgencyTagsAndNullsConflicts() {
        // The two 02:00 readings conflict, so index 1 is expected to be null. 00:00 on 2 January
        // fills index 23 of 1 January, and 3 January falls outside the requested range.
        string xml = "<response><header><resultCode>00</resultCode></header><items>" +
            "<item><tm>2020-01-01 01:00</tm><rn>1.5</rn></item>" +
            "<item><tm>2020-01-01 02:00</tm><rn>2</rn></item><item><tm>2020-01-01 02:00</tm><rn>3</rn></item>" +
            "<item><tm>2020-01-02 00:00</tm><rn>4</rn></item>" +
            "<item><tm>2020-01-03 01:00</tm><rn>9</rn></item></items></response>";
        var days = RainfallBridge.ParseOfficial(xml, "기상청", new DateTime(2020, 1, 1), new DateTime(2020, 1, 1));
        var day = Assert.Single(days.Values);
        Assert.Equal(1.5m, day.Values[0]);
        Assert.Null(day.Values[1]);
        Assert.Equal(4m, day.Values[23]);

        // Assert.Throws matches the exact type, so the second call must throw plain Exception, not
        // a subclass.
        Assert.Throws<InvalidDataException>(() => RainfallBridge.ParseOfficial("<r><result><code>ERR</code></result></r>", "환경부", DateTime.Today, DateTime.Today));
        Assert.Throws<Exception>(() => RainfallBridge.ParseOfficial("<r><resultCode>03</resultCode></r>", "기상청", DateTime.Today, DateTime.Today));
    }

    [Fact]
    public void AnnualStartCountsFromHourOne() {
        // Start hour 23 of 2020 must render as midnight on 2 January. An empty value yields an
        // empty string, and hour 8760 of 2019 must throw.
        Assert.Equal("2020-01-02 00:00", RainfallBridge.AnnualStart(2020, new Dictionary<string, object> { { "value", 10 }, { "start_hour", 23 } }));
        Assert.Equal("", RainfallBridge.AnnualStart(2020, new Dictionary<string, object> { { "value", "" }, { "start_hour", 1 } }));
        Assert.Throws<Exception>(() => RainfallBridge.AnnualStart(2019, new Dictionary<string, object> { { "value", 1 }, { "start_hour", 8760 } }));
    }

    [Fact]
    public void MainStopsAtTheLicenceCheck() {
        // A GUID-named root keeps repeated runs from sharing a folder.
        string root = Path.Combine(Path.GetTempPath(), "telravik-bridge-" + Guid.NewGuid().ToString("N"));
        string job = Path.Combine(root, "job");
        Directory.CreateDirectory(job);
        File.WriteAllText(Path.Combine(job, "request.json"), "{\"mode\":\"catalog\"}");
        Environment.SetEnvironmentVariable("TELRAVIK_TEST_MODE", "1");
        Environment.SetEnvironmentVariable("TELRAVIK_TEST_ROOT", root);
        try {
            // With no arguments Main returns 2. For a job folder it returns 1, deletes
            // request.json, creates no cache and writes the exact licence message.
            Assert.Equal(2, RainfallBridge.Main(new string[0]));
            Assert.Equal(1, RainfallBridge.Main(new[] { job }));
            Assert.False(File.Exists(Path.Combine(job, "request.json")));
            Assert.False(Directory.Exists(Path.Combine(job, "cache")));
            Assert.Equal("현재 PC의 유효한 TelraVik 라이선스가 필요합니다.\r\n라이선스·인터넷 연결·조회 기간을 확인하세요.", File.ReadAllText(Path.Combine(job, "error.txt")));
        } finally {
            Environment.SetEnvironmentVariable("TELRAVIK_TEST_MODE", null);
            Directory.Delete(root, true);
        }
    }
}
