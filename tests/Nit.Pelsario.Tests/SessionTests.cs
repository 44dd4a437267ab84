/*
 * Runs sessions through SessionController against the shared device: sessions built in code, a
 * session loaded from XML, typed fields of a key object, values set then read back, a refused
 * command and a device that does not answer. Execute is the common path: it subscribes to both the
 * result and the error event, starts the session and waits for whichever arrives first. The result
 * and error fields start null in each test because xUnit makes a new instance per test.
 */
using System.Collections.Generic;
using System.Threading;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Xunit;

namespace Nit.Pelsario.Tests
{
    [Collection("link")]
    public class SessionTests
    {
        private readonly LinkFixture link;
        private Session result;
        private Core.Error? error;

        public SessionTests(LinkFixture link)
        {
            this.link = link;
        }

        /// <summary>
        /// Either event ends the wait; Execute returning true only means the session was started.
        /// </summary>
        private void Execute(SessionController controller, Session session)
        {
            ManualResetEvent done = new ManualResetEvent(false);
            controller.OnSessionResult += s => { result = s; done.Set(); };
            controller.OnSessionError += e => { error = e; done.Set(); };
            Assert.True(controller.Execute(session));
            Assert.True(done.WaitOne(30000));
        }

        [Fact]
        public void RunASessionBuiltInCode()
        {
            link.Device.State = 3;
            SessionController controller = new SessionController();
            Session session = controller.CreateSession("state");
            session.AddCommandFromType("ExecuteTryConnection", SessionItem.DirectionType.Output, true);
            session.AddCommandFromType("AskState", SessionItem.DirectionType.Output);
            session.AddCommandFromType("ResponseState", SessionItem.DirectionType.Input);
            Execute(controller, session);

            Assert.Null(error);
            Assert.True(result.ExecuteOk);
            // Index 2 is the ResponseState item, the third command added, carrying the state 3 set
            // on the device.
            Assert.Equal((byte)3, ((State)result.CommandsQueue.ToArray()[2].Message).DeviceState);
        }

        [Fact]
        public void RunASessionLoadedFromXml()
        {
            link.Device.Skin = new byte[] { 12, 3, 4, 5 };
            SessionController controller = new SessionController();
            // Session commands refer to frames by id, and the answer is given by its class name,
            // here ResponseSkin, so its message comes back typed.
            Session session = controller.CreateSessionFromXml(
                "<pelsario><session name='skin'><cmd direction='OUT'>1</cmd><cmd direction='OUT'>2</cmd><cmd direction='IN'>3</cmd></session>" +
                "<frames><cmd><id>1</id><ft>7D</ft><fc>08</fc><pd val='00'/></cmd><cmd><id>2</id><ft>7E</ft><fc>64</fc><pd val='00'/></cmd></frames>" +
                "<answers><cmd name='ResponseSkin'><id>3</id><ft>7F</ft><fc>64</fc><pd val='04'/></cmd></answers></pelsario>");
            Execute(controller, session);

            Assert.Equal("skin", session.Name);
            Assert.True(result.ExecuteOk);
            // The skin code is the first of the bytes set on the device.
            Assert.Equal((byte)12, ((Skin)result.CommandsQueue.ToArray()[2].Message).BTSkinCode);
        }

        [Fact]
        public void AKeyObjectReadInASessionHasItsTypedFields()
        {
            link.Device.Records[0x8B] = new List<byte[]> { new byte[] { 5, 0x12, 0x34 } };
            SessionController controller = new SessionController();
            Session session = controller.CreateSession("key object");
            session.AddCommand(new AskKeyObjectEx(0), SessionItem.DirectionType.Output);
            session.AddCommandFromType("ResponseKeyObject", SessionItem.DirectionType.Input);
            Execute(controller, session);

            KeyObject read = (KeyObject)result.CommandsQueue.ToArray()[1].Message;
            Assert.Equal((byte)5, read.Progr);
            // The record bytes 5, 0x12, 0x34 give progressive 5 and code 0x1234, with the high
            // byte first.
            Assert.Equal((short)0x1234, read.KOCode);
        }

        [Fact]
        public void ALanguageGroupAndASkinSetInASessionAreReadBack()
        {
            SessionController controller = new SessionController();
            Session session = controller.CreateSession("language");
            // the number of languages stays the device's 6, which another test reads
            session.AddCommand(new ExecuteLingGroup(7, 2, 0, 1, 6), SessionItem.DirectionType.Output, true);
            session.AddCommand(new ExecuteSkin(11, 1, 2, 3), SessionItem.DirectionType.Output, true);
            session.AddCommandFromType("AskLingGroup", SessionItem.DirectionType.Output);
            session.AddCommandFromType("ResponseLingGroup", SessionItem.DirectionType.Input);
            session.AddCommandFromType("AskSkin", SessionItem.DirectionType.Output);
            session.AddCommandFromType("ResponseSkin", SessionItem.DirectionType.Input);
            Execute(controller, session);

            // Items 3 and 5 are the two responses, read after the values were sent.
            SessionItem[] items = result.CommandsQueue.ToArray();
            Assert.True(result.ExecuteOk);
            Assert.Equal((byte)7, ((LingGroup)items[3].Message).BtLinguisticGroupCode);
            Assert.Equal((byte)11, ((Skin)items[5].Message).BTSkinCode);
        }

        [Fact]
        public void ANackStopsTheSession()
        {
            // Out of config mode the device refuses ExecuteEndOfCfg, which is what should stop the
            // session.
            link.Device.ConfigMode = false;
            SessionController controller = new SessionController();
            Session session = controller.CreateSession("end");
            session.AddCommand(new ExecuteEndOfCfg(), SessionItem.DirectionType.Output, true);
            session.AddCommand(new ExecuteTryConnection(), SessionItem.DirectionType.Output, true);
            Execute(controller, session);

            Assert.False(result.ExecuteOk);
            // The result's queue holds a single item, though two commands were added.
            Assert.Single(result.CommandsQueue);
        }

        [Fact]
        public void ASilentDeviceTimesTheSessionOut()
        {
            // Responding is restored in finally, so later tests on the shared device still get
            // answers even if this one fails.
            link.Device.Responding = false;
            try
            {
                SessionController controller = new SessionController();
                Session session = controller.CreateSession("silent");
                session.AddCommandFromType("AskState", SessionItem.DirectionType.Output);
                session.AddCommandFromType("ResponseState", SessionItem.DirectionType.Input);
                Execute(controller, session);
            }
            finally
            {
                link.Device.Responding = true;
            }
            // Silence surfaces through OnSessionError as the core's receive timeout.
            Assert.Equal(Core.Error.RXTimeout, error);
        }
    }
}
