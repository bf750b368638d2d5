using System;
using System.Threading.Tasks;
using RallaVik.DMF.Explorer;
using RallaVik.DMF.WPFExtensions.TreeView;
using Xunit;

namespace DMF.Tests.Explorer
{
    /// <summary>
    /// How a link reaches the explorer (015): the protocol handler (006) sends "pid|session|url" with
    /// NamedPipeListener&lt;string&gt;.SendMessage to the listener of the running explorer, or starts it with the url; either
    /// way the url may end in "?farmid=&lt;guid&gt;". MainWindow hands the tree ExplorerLocation's result.
    /// </summary>
    public class ExplorerLinkTests
    {
        private const string Url = "https://sp.example/sites/team/Shared Documents/Reports";
        private const string FarmId = "?farmid=6f1c2a52-8f43-4c3e-9d0a-1b2c3d4e5f60";

        [Fact]
        public async Task SendMessageReachesTheListenerOnThePipe()
        {
            var pipeName = "DMF.Tests." + Guid.NewGuid().ToString("N");
            var received = new TaskCompletionSource<string>();
            using (var listener = new NamedPipeListener<string>(pipeName))
            {
                listener.MessageReceived += (s, e) => received.TrySetResult(e.Message);
                listener.Error += (s, e) => received.TrySetException(e.Exception);
                listener.Start();

                NamedPipeListener<string>.SendMessage("4120|1|" + Url + FarmId, pipeName);

                Assert.Same(received.Task, await Task.WhenAny(received.Task, Task.Delay(10000)));
                Assert.Equal("4120|1|" + Url + FarmId, await received.Task);
            }
        }

        [Fact]
        public void SendMessageWithoutAListenerTimesOut()
        {
            Assert.Throws<TimeoutException>(() => NamedPipeListener<string>.SendMessage("1|1|" + Url, "DMF.Tests." + Guid.NewGuid().ToString("N"), 200));
        }

        [Theory]
        [InlineData(Url, Url)]
        [InlineData(Url + FarmId, Url)]
        [InlineData(" " + Url + "?FarmId=6f1c2a52-8f43-4c3e-9d0a-1b2c3d4e5f60 ", Url)]
        [InlineData("", "")]
        [InlineData(null, "")]
        public void TheTreeOpensTheUrlWithoutItsFarmId(string url, string expected)
        {
            Assert.Equal(expected, ExplorerLocation.FromUrl(url));
        }

        [Fact]
        public void AMessageToThisExplorerGivesItsLocation()
        {
            Assert.True(ExplorerLocation.TryGetLocationFromMessage("4120|1|" + Url + FarmId, 4120, 1, out var location));
            Assert.Equal(Url, location);
        }

        [Theory]
        [InlineData("4121|1|" + Url)]  // another explorer
        [InlineData("4120|2|" + Url)]  // another session
        [InlineData("4120|1|")]        // no url
        [InlineData("4120|" + Url)]    // malformed
        [InlineData("x|1|" + Url)]
        [InlineData(null)]
        public void OtherMessagesAreIgnored(string message)
        {
            Assert.False(ExplorerLocation.TryGetLocationFromMessage(message, 4120, 1, out var location));
            Assert.Equal(string.Empty, location);
        }
    }
}
