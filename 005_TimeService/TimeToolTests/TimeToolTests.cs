/*
 * Runs TimeTool.exe under mono, reads its first three output lines, and checks that their
 * timestamps match the local clock and step by exactly one second.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using Xunit;

public class TimeToolTests
{
    [Fact]
    public void PrintedTimesAdvanceOneSecondAtATimeFromTheLocalClock()
    {
        var start = new ProcessStartInfo("mono", "TimeTool.exe")
        {
            WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            UseShellExecute = false,
            RedirectStandardOutput = true,
        };
        using (Process tool = Process.Start(start))
        {
            try
            {
                var times = new DateTime[3];
                for (int i = 0; i < times.Length; i++)
                {
                    string line = tool.StandardOutput.ReadLine();
                    // The timestamp is taken as the last 19 characters, the exact length of the
                    // yyyy-MM-dd HH:mm:ss format.
                    times[i] = DateTime.ParseExact(line.Substring(line.Length - 19), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                }
                // The first time may be up to one second ahead of now or up to ten seconds behind.
                Assert.InRange(DateTime.Now - times[0], TimeSpan.FromSeconds(-1), TimeSpan.FromSeconds(10));
                Assert.Equal(TimeSpan.FromSeconds(1), times[1] - times[0]);
                Assert.Equal(TimeSpan.FromSeconds(1), times[2] - times[1]);
            }
            finally
            {
                // Killing the tool in finally stops it even when a read or assertion throws.
                tool.Kill();
            }
        }
    }
}
