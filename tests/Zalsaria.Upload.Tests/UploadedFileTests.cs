/*
 * Tests UploadedFile's byte counts, fraction done, size strings and time-left estimate. The
 * constructor sets the invariant culture on the test thread, so that "2.93" and "1.5" format with
 * a period.
 */
using System.Globalization;
using System.Threading;
using Xunit;

namespace Zalsaria.Upload.Tests
{
    public class UploadedFileTests
    {
        public UploadedFileTests()
        {
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        }

        [Fact]
        public void FractionAndBytesFollowTheReceivedBytesPastHalf()
        {
            UploadedFile file = new UploadedFile(4000);
            file.UpdateProgress(1000);
            file.UpdateProgress(2000, "a.txt");
            // Updates add up: 1000 plus 2000 makes BytesDone 3000, which is 0.75 of 4000, and 3000
            // / 1024 rounds to 2.93 KB.
            Assert.Equal(0.75, file.DonePercents);
            Assert.Equal(3000, file.BytesDone);
            Assert.Equal("2.93&nbsp;KB", file.BytesDoneString);
            Assert.Equal("a.txt", file.CurrentFile);
        }

        [Fact]
        public void SizesTakeTheLargestUnitThatTheyExceed()
        {
            // 1024 does not exceed 1024, so it stays in bytes, while 1536 / 1024 gives 1.5 KB.
            Assert.Equal("1024&nbsp;B", new UploadedFile(1024).TotalBytesString);
            Assert.Equal("1.5&nbsp;KB", new UploadedFile(1536).TotalBytesString);
            Assert.Equal("2&nbsp;MB", new UploadedFile(2 * 1048576 + 1).TotalBytesString);
            Assert.Equal("1.5&nbsp;GB", new UploadedFile(1610612736).TotalBytesString);
        }

        [Fact]
        public void TimeLeftDividesTheRestByTheSpeedWeightedOverThePolls()
        {
            // With nothing received yet, no speed exists and the time left reads 0:00.
            Assert.Equal("0:00", new UploadedFile(10000).TimeLeftString);
            UploadedFile file = new UploadedFile(10000);
            file.UpdateProgress(1000);
            Thread.Sleep(100);
            file.ComputeSpeed();
            double first = file.Speed;
            Assert.InRange(first, 1000, 10000);
            Assert.Equal(9000 / first, file.TimeLeft.TotalSeconds, 3);
            file.UpdateProgress(3000);
            Thread.Sleep(100);
            file.ComputeSpeed();
            // After the second poll, 6000 bytes are left, divided by the two speeds weighted half
            // and half.
            Assert.Equal(6000 / (0.5 * first + 0.5 * file.Speed), file.TimeLeft.TotalSeconds, 3);
        }
    }
}
