using System.Threading;
using Xunit;

namespace Zalsaria.Upload.Tests
{
    public class SampleHost : StandIn
    {
        public SampleHost() : base("001_Sample/src") { }
    }

    /// <summary>001_Sample on the IIS stand-in, used as a browser uses it.</summary>
    public class SampleTests : IClassFixture<SampleHost>
    {
        private readonly StandIn host;

        public SampleTests(SampleHost host)
        {
            this.host = host;
        }

        [Fact]
        public void UploadShowsProgressThenTheResultAndClosesThePopUp()
        {
            string page = host.Fetch("/Default.aspx", null);
            // The same session cookie goes with the upload and with every poll of Progress.aspx.
            string cookie = StandIn.Match(page, "Set-Cookie: (ASP.NET_SessionId=[^;]+)");
            string id = StandIn.Match(page, "'UPLID=([0-9a-f]{20})'");
            Assert.Contains("onClick=\"submit_btn_click()\"", page);
            byte[] body = StandIn.Upload(page, "a<b>.txt", new string('x', 200000));
            string progress = null;
            // Sends three quarters of the body, polls progress from the delegate, and then sends
            // the rest. For example, a body of 200,400 bytes splits after 150,300. The loop polls
            // every 50 ms, up to 100 times, which is about five seconds, and stops at the first
            // page that shows (75%).
            string back = host.Send("POST", "/Default.aspx?UPLID=" + id, cookie, StandIn.ContentType, body, body.Length * 3 / 4, delegate
            {
                for (int i = 0; i < 100 && (progress == null || !progress.Contains("(75%)")); i++)
                {
                    Thread.Sleep(50);
                    progress = host.Fetch("/Progress.aspx?UPLID=" + id, cookie);
                }
            });
            Assert.Contains("(75%)", progress);
            Assert.Contains("width:75%", progress);
            // The name "a<b>.txt" checks that the file name is HTML-encoded on both pages.
            Assert.Contains("id=\"file\">a&lt;b&gt;.txt<", progress);
            Assert.Contains("Refresh: 1,Progress.aspx?UPLID=" + id, progress);

            Assert.Contains("id=\"file_name\">a&lt;b&gt;.txt<", back);
            Assert.Matches("id=\"file_size\">[0-9.]+&nbsp;KB<", back);
            Assert.Matches("id=\"total_time\">0:[0-9][0-9]<", back);

            // Polled after the post has returned, the progress page must close the pop-up and stop
            // refreshing itself.
            string closing = host.Fetch("/Progress.aspx?UPLID=" + id, cookie);
            Assert.Contains("window.close();", closing);
            Assert.DoesNotContain("Refresh:", closing);
        }

        [Fact]
        public void UploadWhoseBodyFollowsTheHeadersLaterArrivesWhole()
        {
            string page = host.Fetch("/Default.aspx", null);
            byte[] body = StandIn.Upload(page, "later.txt", "x");
            string back = host.Send("POST", "/Default.aspx?UPLID=" + StandIn.Match(page, "'UPLID=([0-9a-f]{20})'"), null, StandIn.ContentType, body, 0, delegate { Thread.Sleep(200); });
            Assert.Contains("id=\"file_name\">later.txt<", back);
        }

        [Fact]
        public void NoFileChosenPostsBackWithoutResultOrError()
        {
            string page = host.Fetch("/Default.aspx", null);
            // An empty file name and empty content imitate a post with no file chosen.
            byte[] body = StandIn.Upload(page, "", "");
            string back = host.Send("POST", "/Default.aspx", null, StandIn.ContentType, body, body.Length, null);
            Assert.StartsWith("HTTP/1.1 200", back);
            Assert.DoesNotContain("vysledek", back);
        }
    }
}
