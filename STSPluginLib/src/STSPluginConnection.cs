/*
 * Client for a line-based XML protocol over TCP port 3691. Connect opens the socket, starts a
 * background reader thread and takes the server's first message as a status reply. Each command
 * method serializes a request object and sends it as one line under ClientLock. It then spins
 * until the reader sets readFinished and deserializes the text collected in readText. Lines
 * starting with <ereignis bypass that buffer and are raised through EreignisTriggered. Commands
 * throw InvalidOperationException unless Connect succeeded, and Disconnect, or a socket or IO
 * error in the reader, clears Connected.
 */
using STSPluginLib.XML;
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace STSPluginLib
{
    public class STSPluginConnection : IDisposable
    {
        private string Host { get; }

        private TcpClient Client { get; set; }

        private NetworkStream ClientStream { get; set; }

        /// <summary>
        /// Receives the diagnostic messages, including sent and received XML and caught exceptions;
        /// leaving it null disables output.
        /// </summary>
        public Action<string> DebugAction { get; set; }

        /// <summary>
        /// Set only by a successful Connect and cleared by Disconnect; the send methods check it
        /// before writing.
        /// </summary>
        public bool Connected { get; private set; }

        /// <summary>
        /// Runs Read. The waiting loops also stop once this thread is no longer alive, so a closed
        /// stream ends a wait instead of leaving it spinning.
        /// </summary>
        private Thread ReadThread { get; set; }

        public delegate void EreignisTriggeredEventHandler(STSEreignisResponse response);

        /// <summary>
        /// Raised on a thread-pool task for each received line starting with &lt;ereignis; the
        /// argument is null if that line does not deserialize.
        /// </summary>
        public event EreignisTriggeredEventHandler EreignisTriggered;

        public STSPluginConnection(string host, Action<string> debugAction = null)
        {
            this.Host = host;
            this.DebugAction = debugAction;
        }

        /// <summary>
        /// Returns null without reconnecting if already connected. Otherwise it returns the parsed
        /// greeting status, or null when connecting fails or the greeting can't be parsed; in that
        /// case Connected stays false.
        /// </summary>
        public STSStatus Connect()
        {
            if (this.Connected)
            {
                return null;
            }

            this.Client = new TcpClient();
            try
            {
                this.Client.Connect(this.Host, 3691);
                this.ClientStream = this.Client.GetStream();
                this.ReadThread = new Thread(Read) { IsBackground = true };
                this.ReadThread.Start();
                // With isList false, as it is before any command, the first non-event line
                // completes the greeting and ends this busy-wait; the wait also ends if the reader
                // thread exits.
                while (!this.readFinished && this.ReadThread.IsAlive)
                {

                }
                var answer = this.readText.FromXML<STSStatus>();
                // Resetting the shared buffer and flag keeps the greeting from being prepended to
                // the first command's reply.
                this.readText = "";
                this.readFinished = false;
                this.Write("STS Plugin Connection");
                if (answer != null)
                {
                    this.Write("Status: " + answer.Code.ToString());
                    this.Write(answer.Text);
                    this.Connected = true;
                    return answer;
                }
            }
            catch (Exception ex)
            {
                // Failures are only reported through DebugAction; the caller just sees null.
                this.Write(ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Held for a whole send-and-wait cycle, so concurrent commands can't interleave their
        /// requests or share one reply buffer.
        /// </summary>
        private readonly object ClientLock = new object();

        /// <summary>
        /// Forwards text to DebugAction when one is set.
        /// </summary>
        void Write(string text)
        {
            this.DebugAction?.Invoke(text);
        }

        /// <summary>
        /// Also called by Read on socket or IO errors and by Dispose. The reader notices Interrupt
        /// at its next Thread.Sleep and leaves its loop; any exception here is swallowed.
        /// </summary>
        public void Disconnect()
        {
            try
            {
                this.ReadThread?.Interrupt();

                this.Client?.Close();
                this.Connected = false;
            }
            catch { }

        }

        #region STS Commands        

        /// <summary>
        /// 000 = register
        /// 
        /// Das Kommando dient zur Anmeldung eines Client Programmen beim STS-Server.
        /// Der Server benötigt die Version des verwendeten Protokolls, um zu bestimmen welche STS-Version er unterstützt.
        /// </summary>
        /// <param name="name"></param>
        /// <param name="autor"></param>
        /// <param name="version"></param>
        /// <param name="protokoll"></param>
        /// <param name="text"></param>
        /// <returns></returns>
        public STSStatus Register(string name, string autor, string version, int protokoll, string text)
        {
            // With isList false, the first received line is taken as the whole reply.
            return SendReceive<STSStatus, STSRegisterCommand>(new STSRegisterCommand(name, autor, version, protokoll, text), false);
        }

        /// <summary>
        /// 021 = simzeit
        /// 
        /// Fragt die aktuelle Zeit der Anlage ab.
        /// </summary>
        /// <param name="sender"></param>
        /// <returns></returns>
        public STSSimzeitResponse Simzeit(string sender)
        {
            return this.SendReceive<STSSimzeitResponse, STSSimzeitCommand>(new STSSimzeitCommand(sender), false);
        }

        /// <summary>
        /// 100 = anlageninfo
        /// 
        /// Das Kommando dient dazu Informationen über die Anlage abzufragen.
        /// </summary>
        /// <returns></returns>
        public STSAnlageninfoResponse Anlageninfo()
        {
            return this.SendReceive<STSAnlageninfoResponse, STSAnlageninfoCommand>(new STSAnlageninfoCommand(), false);
        }

        /// <summary>
        /// 105 = bahnsteigliste
        /// 
        /// Ermöglicht die Abfrage zu der Liste aller Bahnsteige incl. deren Nachbarschaftsinformationen in der Anlage.
        /// Dieses Kommando liefert nur unterstütze Streckenelement, die als Haltepunkt konfiguriert sind.
        /// </summary>
        /// <returns></returns>
        public STSBahnsteiglisteResponse Bahnsteigliste()
        {
            // With isList true, lines accumulate until one contains "</" other than
            // "</bahnsteig>", so a platform's own closing tag does not end the reply early.
            return SendReceive<STSBahnsteiglisteResponse, STSBahnsteiglisteCommand>(new STSBahnsteiglisteCommand(), true);
        }

        /// <summary>
        /// 200 = zugliste
        /// 
        /// Fragt die Liste aller Züge in der Anlage ab.
        /// </summary>
        /// <returns></returns>
        public STSZuglisteResponse Zugliste()
        {
            // With isList true, a self-closing <zug .../> line has no "</", so collection
            // continues until a line containing "</" arrives, such as a closing </zugliste>.
            return this.SendReceive<STSZuglisteResponse, STSZuglisteCommand>(new STSZuglisteCommand(), true);
        }

        /// <summary>
        /// 202 = zugdetails
        /// 
        /// Fragt die Detailinformationen zu einem Zug ab.
        /// </summary>
        /// <param name="zid"></param>
        /// <returns></returns>
        public STSZugdetailsResponse Zugdetails(int zid)
        {
            return SendReceive<STSZugdetailsResponse, STSZugdetailsCommand>(new STSZugdetailsCommand(zid), false);
        }

        /// <summary>
        /// 205 = zugfahrplan
        /// 
        /// Fragt den Fahrplan eines Zugs ab.
        /// </summary>
        /// <param name="zid"></param>
        /// <returns></returns>
        public STSZugfahrplanResponse Zugfahrplan(int zid)
        {
            // Multi-line reply, finished by the same "</" rule as Zugliste.
            return SendReceive<STSZugfahrplanResponse, STSZugfahrplanCommand>(new STSZugfahrplanCommand(zid), true);
        }

        /// <summary>
        /// 220 = ereignis
        /// 
        /// Meldet für einen Zug ein Ereignis an, ohne auf eine Antwort zu warten.
        /// </summary>
        /// <param name="zid"></param>
        /// <param name="art"></param>
        /// <returns></returns>
        public STSEreignisResponse Ereignis(int zid, string art)
        {
            // With waitAnswer false nothing is awaited and the answer is an empty string. FromXML
            // turns that into null, so this returns null; matching <ereignis> lines are later
            // delivered through EreignisTriggered.
            return SendReceive<STSEreignisResponse, STSEreignisCommand>(new STSEreignisCommand(zid, art), false, false);
        }

        /// <summary>
        /// 400 = wege
        /// 
        /// Fragt die Streckenpläne von der Anlage ab.
        /// </summary>
        /// <returns></returns>
        public STSWegeResponse Wege()
        {
            return SendReceive<STSWegeResponse, STSWegeCommand>(new STSWegeCommand(), true);
        }
        #endregion

        #region Communication
        /// <summary>
        /// Reply text built by the reader thread. Lines are concatenated without separators, and
        /// the waiting caller resets it to an empty string after taking it.
        /// </summary>
        private string readText;
        /// <summary>
        /// Volatile because the reader sets it while another thread spins on it.
        /// </summary>
        private volatile bool readFinished;
        /// <summary>
        /// Completion rule for the pending reply, set by SendReceiveString before sending; false
        /// means any line finishes the reply.
        /// </summary>
        private bool isList;

        /// <summary>
        /// Runs on ReadThread for the connection's lifetime, reading UTF-8 lines from the stream
        /// and routing each one either to event dispatch or to the reply buffer.
        /// </summary>
        private void Read()
        {
            try
            {
                var reader = new StreamReader(this.ClientStream, Encoding.UTF8);
                while (true)
                {
                    try
                    {
                        // The short sleep is where Disconnect's Interrupt is observed; the
                        // resulting ThreadInterruptedException breaks the loop.
                        Thread.Sleep(10);
                    }
                    catch (ThreadInterruptedException)
                    {
                        break;
                    }
                    var line = reader.ReadLine();
                    if (line == null)
                    {
                        // End of stream: the thread exits, which also releases callers spinning on
                        // ReadThread.IsAlive.
                        return;
                    }
                    if (line.Trim().StartsWith("<ereignis"))
                    {
                        // Handled on the thread pool so a slow subscriber doesn't stop the loop
                        // from reading replies.
                        Task.Run(() =>
                        {
                            this.EreignisTriggered?.Invoke(line.FromXML<STSEreignisResponse>());
                        });
                    }
                    else
                    {
                        this.readText += line;
                        // For example, with isList true "</bahnsteig>" keeps collecting while
                        // "</bahnsteigliste>" finishes; with isList false any line finishes.
                        if ((line.Trim().Contains("</") && !line.Trim().Contains("</bahnsteig>")) || !this.isList)
                        {
                            this.readFinished = true;
                        }
                    }
                }
            }
            catch (SocketException ex)
            {
                // A socket or IO failure ends the reader and disconnects, so later commands throw
                // InvalidOperationException.
                this.Write(string.Format("Socket Exception! Assuming connection was terminated. Exception: {0}", ex));
                this.Disconnect();
            }
            catch (IOException ex)
            {
                this.Write(string.Format("IO Exception! Assuming connection was terminated. Exception: {0}", ex));
                this.Disconnect();
            }
        }

        /// <summary>
        /// Serializes the request, exchanges it as text and deserializes the reply as T. A reply
        /// that is empty or doesn't match T comes back as null for class types.
        /// </summary>
        private T SendReceive<T, U>(U request, bool isList = false, bool waitAnswer = true)
        {
            if (!Connected) throw new InvalidOperationException("Not connected!");

            var xml = request.ToXML();
            this.Write("Obj -> XML : " + xml);
            var answer = SendReceiveString(xml, isList, waitAnswer);
            this.Write("XML: " + answer);
            var obj = answer.FromXML<T>();
            this.Write("XML -> Obj: " + (obj != null));
            return obj;
        }

        /// <summary>
        /// Holds ClientLock for the whole exchange. The buffer and flag are cleared even when no
        /// answer was awaited, which drops any text that arrived meanwhile.
        /// </summary>
        private string SendReceiveString(string msg, bool isList, bool waitAnswer)
        {
            if (!Connected) throw new InvalidOperationException("Not connected!");
            lock (this.ClientLock)
            {
                this.isList = isList;
                this.Write("> " + msg);
                // Zum STS senden
                SendString(msg + Environment.NewLine);
                // Wenn Antwort erwartet wird, auf diese Warten
                var answer = "";
                if (waitAnswer)
                {
                    // If the reader thread has ended, the wait stops and whatever partial text is
                    // buffered is returned.
                    while (!this.readFinished && this.ReadThread.IsAlive)
                    {

                    }
                    answer = this.readText;
                }
                // Antwort löschen und next
                this.readText = "";
                this.readFinished = false;
                this.Write("< " + answer);
                return answer;
            }
        }

        /// <summary>
        /// Encodes as UTF-8 and flushes so the line goes out immediately; callers append the
        /// newline.
        /// </summary>
        private void SendString(string msg)
        {
            if (!Connected) throw new InvalidOperationException("Not connected!");

            var data = Encoding.UTF8.GetBytes(msg);
            this.ClientStream.Write(data, 0, data.Length);
            this.ClientStream.Flush();
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Disconnects first so the reader is interrupted and Connected cleared, then disposes the
        /// client.
        /// </summary>
        public void Dispose()
        {
            this.Disconnect();
            this.Client?.Dispose();
        }
        #endregion
    }
}
