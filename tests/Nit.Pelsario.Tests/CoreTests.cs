/*
 * Exercises the Core transport against the device at the other end of the shared link: opening and
 * closing, a request answered by its typed response, cloning of messages that carry an ID, and a
 * message sent in blocks. Every class in the "link" collection shares one LinkFixture, and xUnit
 * does not run tests of one collection in parallel, so each test relies on state earlier ones left
 * on the device and the core.
 */
using System.Text;
using System.Threading;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.Comm.Core;
using Xunit;

namespace Nit.Pelsario.Tests
{
    [Collection("link")]
    public class CoreTests
    {
        private readonly LinkFixture link;

        public CoreTests(LinkFixture link)
        {
            this.link = link;
        }

        /// <summary>
        /// Closes, checks that nothing can be sent while closed, then reopens on the fixture's host
        /// port so the core ends connected as the fixture left it.
        /// </summary>
        [Fact]
        public void OpenAndCloseTheLink()
        {
            Core core = CoreFactory.GetCore();
            Assert.True(core.Close());
            Assert.False(core.IsConnected);
            Assert.False(core.SendMessage(new ExecuteTryConnection()));
            Assert.True(core.Open(link.HostPort, false));
            Assert.True(core.IsConnected);
        }

        [Fact]
        public void SendAMessageAndGetTheTypedResponse()
        {
            object received = null;
            ManualResetEvent done = new ManualResetEvent(false);
            // Both the response and the event's completion go through the handler; the wait gives
            // up after 30 seconds.
            Core.OnDataReceivedEventHandler handler = m => { received = m; done.Set(); };
            link.Core.OnDataReceived += handler;
            link.Core.SendMessage(CommandController.CommandsList["AskFwVersion"].Clone());
            Assert.True(done.WaitOne(30000));
            // The handler is removed before the acknowledgement goes out, so later traffic cannot
            // overwrite received.
            link.Core.OnDataReceived -= handler;
            link.Core.SendMessage(new ExecuteAck());

            ResponseFwVersion response = Assert.IsType<ResponseFwVersion>(received);
            // The response's version, release and build are compared with whatever firmware bytes
            // the device holds now, so this holds whichever test set them.
            Assert.Equal(link.Device.FwVersion, new[] { (byte)response.Version, (byte)response.Release, (byte)response.Build });
        }

        /// <summary>
        /// Each of the three ID-carrying types must keep its ID through Clone.
        /// </summary>
        [Fact]
        public void CloneAMessageCarryingAnId()
        {
            Assert.Equal(0x01020304u, ((ResponseID)new ResponseID(0x01020304u).Clone()).Id);
            Assert.Equal(0x01020304u, ((ResponseIDEx)new ResponseIDEx(5, 0x01020304u).Clone()).Id);
            Assert.Equal(0x01020304u, ((ExecuteIDEx)new ExecuteIDEx(5, 0x01020304u).Clone()).Id);
        }

        /// <summary>
        /// A 30-character text sent in 16-byte blocks must be counted as five block messages, reach
        /// the end event with success, and land on the device as the same INFO field.
        /// </summary>
        [Fact]
        public void SendAFragmentedMessage()
        {
            ExecuteTextualMessage text = new ExecuteTextualMessage(7, 1, 30, Encoding.ASCII.GetBytes("thirty characters of some text"));
            bool? ended = null;
            ManualResetEvent done = new ManualResetEvent(false);
            Core.OnBlockedMessagesEndSendingEventHandler handler = ok => { ended = ok; done.Set(); };
            link.Core.OnBlockedMessagesEndSending += handler;
            // The count is worked out before sending; the send itself finishes through
            // OnBlockedMessagesEndSending.
            Assert.Equal(5, link.Core.NumOfBlockedMessages(text, 16));
            link.Core.SendBlockedMessage(text, 16);
            Assert.True(done.WaitOne(30000));
            link.Core.OnBlockedMessagesEndSending -= handler;

            Assert.True(ended);
            Assert.Equal(text.FieldINFO, link.Device.Records[0x72][0]);
        }
    }
}
