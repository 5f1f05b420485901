using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using STSPluginLib;
using STSPluginLib.XML;
using Xunit;

// One class: every test here uses the simulator's fixed port 3691, so they run one after another.
public class STSPluginConnectionTests
{
    [Fact]
    public void PluginReadsAnswersAndEventsFromTheSimulator()
    {
        var sim = new StsSimulator(Path.Combine(AppContext.BaseDirectory, "layout.xml"));
        sim.Start();
        try
        {
            using var connection = new STSPluginConnection("127.0.0.1");
            var events = new BlockingCollectionOfOne();
            connection.EreignisTriggered += events.Set;
            Assert.Equal(300, connection.Connect().Code);
            Assert.True(connection.Register("Test", "ELROREX", "1", 1, "Test").Ok);

            // The expected values are those of train 2 in the layout the simulator loaded.
            var details = connection.Zugdetails(2);
            Assert.Equal("S 12", details.Name);
            Assert.Equal("Halt in 3", details.HinweisText);
            Assert.False(details.AmGleis);

            var bahnsteige = connection.Bahnsteigliste();
            Assert.Equal(3, bahnsteige.Bahnsteige.Count);
            Assert.Equal("2", bahnsteige.Bahnsteige[0].Nachbarn[0].Name);

            var fahrplan = connection.Zugfahrplan(1).Fahrplan;
            // The first stop has no arrival time, which must come back as null rather than a
            // default TimeSpan.
            Assert.Null(fahrplan[0].AnUhrzeit);
            Assert.Equal(new TimeSpan(8, 2, 0), fahrplan[0].AbUhrzeit);
            Assert.Equal(new TimeSpan(8, 15, 0), fahrplan[1].AnUhrzeit);

            connection.Ereignis(1, STSEreignisArt.ABFAHRT);
            Assert.Equal(1, connection.Zugliste().Züge[0].ZID); // the registration has arrived
            // Trigger returns how many clients received the event, so 1 means exactly this
            // connection registered train 1 for ABFAHRT.
            Assert.Equal(1, sim.Trigger(1, STSEreignisArt.ABFAHRT));
            var ereignis = events.Wait();
            Assert.Equal(STSEreignisArt.ABFAHRT, ereignis.Art);
            Assert.Equal("RE 4711", ereignis.Name);
        }
        finally
        {
            sim.Stop();
        }
    }

    [Fact]
    public void EreignisInsideAPendingListIsRaisedAndDoesNotEndTheAnswer()
    {
        var listener = new TcpListener(IPAddress.Loopback, 3691);
        listener.Start();
        var peer = Task.Run(() =>
        {
            using var tcp = listener.AcceptTcpClient();
            var writer = new StreamWriter(tcp.GetStream()) { AutoFlush = true };
            var reader = new StreamReader(tcp.GetStream());
            writer.WriteLine("<status code=\"300\">bereit</status>");
            // Waits for the zugliste request before sending the list. The ereignis line sits
            // between the two zug lines.
            reader.ReadLine();
            writer.WriteLine("<zugliste>");
            writer.WriteLine("<zug zid=\"5\" name=\"IC 1\" />");
            writer.WriteLine("<ereignis art=\"ankunft\" zid=\"5\" name=\"IC 1\" />");
            writer.WriteLine("<zug zid=\"6\" name=\"IC 2\" />");
            writer.WriteLine("</zugliste>");
            // Blocks until the client sends another line or closes, so the socket stays open while
            // the test reads the answer.
            reader.ReadLine();
        });
        try
        {
            using var connection = new STSPluginConnection("127.0.0.1");
            var events = new BlockingCollectionOfOne();
            connection.EreignisTriggered += events.Set;
            connection.Connect();

            var zugliste = connection.Zugliste();

            // Two trains means the ereignis line was neither counted as a train nor taken as the
            // end of the list.
            Assert.Equal(2, zugliste.Züge.Count);
            Assert.Equal("ankunft", events.Wait().Art);
        }
        finally
        {
            listener.Stop();
        }
    }

    [Fact]
    public void ConnectAgainAfterDisconnect()
    {
        var sim = new StsSimulator(Path.Combine(AppContext.BaseDirectory, "layout.xml"));
        sim.Start();
        try
        {
            using var connection = new STSPluginConnection("127.0.0.1");
            Assert.Equal(300, connection.Connect().Code);
            // The same connection object is reused to check that Connect works again after
            // Disconnect.
            connection.Disconnect();

            // The null-conditional turns a null greeting into a failed assertion instead of a
            // NullReferenceException.
            Assert.Equal(300, connection.Connect()?.Code);
            Assert.True(connection.Register("Test", "ELROREX", "1", 1, "Test").Ok);
        }
        finally
        {
            sim.Stop();
        }
    }

    [Fact]
    public async Task RequestEndsWhenTheSimulatorHangsUpBeforeAnswering()
    {
        var listener = new TcpListener(IPAddress.Loopback, 3691);
        listener.Start();
        // The peer greets, reads the zugliste request and then disposes the socket without
        // answering.
        var peer = Task.Run(() =>
        {
            using var tcp = listener.AcceptTcpClient();
            var writer = new StreamWriter(tcp.GetStream()) { AutoFlush = true };
            writer.WriteLine("<status code=\"300\">bereit</status>");
            new StreamReader(tcp.GetStream()).ReadLine();
        });
        try
        {
            using var connection = new STSPluginConnection("127.0.0.1");
            connection.Connect();

            // Running the request on a task lets the test detect a hang instead of blocking
            // forever.
            var zugliste = Task.Run(() => connection.Zugliste());

            // If Zugliste still blocks after 5 seconds, the delay task wins and Assert.Same fails.
            Assert.Same(zugliste, await Task.WhenAny(zugliste, Task.Delay(5000)));
            // A hang-up before the answer must give null rather than an exception.
            Assert.Null(await zugliste);
        }
        finally
        {
            listener.Stop();
        }
    }

    [Fact]
    public void CommandBeforeConnectThrows()
    {
        using var connection = new STSPluginConnection("127.0.0.1");
        // No Connect was called, so the command must throw InvalidOperationException.
        Assert.Throws<InvalidOperationException>(() => connection.Zugliste());
    }

    /// <summary>
    /// Holds one event from the reading side for the test thread. Set stores the value before
    /// signalling, so Wait sees it once the signal is up. A later event overwrites the value, and
    /// the event stays signalled after the first Set.
    /// </summary>
    private class BlockingCollectionOfOne
    {
        private readonly ManualResetEventSlim arrived = new ManualResetEventSlim();
        private STSEreignisResponse value;
        public void Set(STSEreignisResponse response) { value = response; arrived.Set(); }
        /// <summary>
        /// Fails with "no event" if nothing arrives within 5000 ms.
        /// </summary>
        public STSEreignisResponse Wait() { Assert.True(arrived.Wait(5000), "no event"); return value; }
    }
}
