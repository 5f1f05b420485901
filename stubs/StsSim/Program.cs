// Stand-in for the STS signal-box simulator's plugin interface: a plain replacement for the game,
// not the game. It listens on TCP port 3691, greets each client with a <status> line and answers
// one XML element a line from the layout in layout.xml. Typing "ereignis <zid> <art>" on its
// console sends that event to every client that registered it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

public class StsSimulator
{
    private readonly XElement layout;
    private readonly TcpListener listener;
    private readonly List<Client> clients = new List<Client>();

    private class Client
    {
        public StreamWriter Writer;
        public HashSet<(int, string)> Ereignisse = new HashSet<(int, string)>();
    }

    public StsSimulator(string layoutFile, int port = 3691)
    {
        layout = XElement.Load(layoutFile);
        listener = new TcpListener(IPAddress.Loopback, port);
    }

    public void Start()
    {
        listener.Start();
        new Thread(() =>
        {
            try
            {
                while (true)
                {
                    var tcp = listener.AcceptTcpClient();
                    new Thread(() => Serve(tcp)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
        }) { IsBackground = true }.Start();
    }

    public void Stop() => listener.Stop();

    private void Serve(TcpClient tcp)
    {
        var client = new Client { Writer = new StreamWriter(tcp.GetStream(), new UTF8Encoding(false)) { AutoFlush = true } };
        lock (clients) clients.Add(client);
        try
        {
            Send(client, Status(300, "STS Stand-in bereit"));
            var reader = new StreamReader(tcp.GetStream(), Encoding.UTF8);
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (line.Trim().Length == 0) continue;
                XElement request;
                try { request = XElement.Parse(line); }
                catch (System.Xml.XmlException) { Send(client, Status(400, "Ungültiges XML")); continue; }
                var answer = Answer(client, request);
                if (answer != null) Send(client, answer);
            }
        }
        catch (IOException) { }
        finally
        {
            lock (clients) clients.Remove(client);
            tcp.Close();
        }
    }

    private string Answer(Client client, XElement request)
    {
        int zid = (int?)request.Attribute("zid") ?? 0;
        var zug = layout.Elements("zug").FirstOrDefault(z => (int)z.Attribute("zid") == zid);
        switch (request.Name.LocalName)
        {
            case "register":
                return Status(220, "Angemeldet: " + (string)request.Attribute("name"));
            case "simzeit":
                return Line(new XElement("simzeit", new XAttribute("sender", (string)request.Attribute("sender") ?? ""),
                    new XAttribute("zeit", (long)DateTime.Now.TimeOfDay.TotalMilliseconds)));
            case "anlageninfo":
                return Line(new XElement("anlageninfo", layout.Attributes()));
            case "bahnsteigliste":
                return List("bahnsteigliste", layout.Elements("bahnsteig").SelectMany(b => b.HasElements
                    ? new[] { Open(b) }.Concat(b.Elements("n").Select(Line)).Append("</bahnsteig>")
                    : new[] { Line(b) }));
            case "zugliste":
                return List("zugliste", layout.Elements("zug").Select(z => Line(new XElement("zug", z.Attribute("zid"), z.Attribute("name")))));
            case "zugdetails":
                return zug == null ? Status(402, "Zug unbekannt") : Line(new XElement("zugdetails", zug.Attributes()));
            case "zugfahrplan":
                return zug == null ? Status(402, "Zug unbekannt")
                    : List("zugfahrplan", zug.Elements("gleis").Select(Line), new XAttribute("zid", zid));
            case "ereignis":
                lock (clients) client.Ereignisse.Add((zid, (string)request.Attribute("art")));
                return null;
            case "wege":
                return List("wege", layout.Elements("shape").Concat(layout.Elements("connector")).Select(Line));
            default:
                return Status(401, "Unbekanntes Kommando: " + request.Name.LocalName);
        }
    }

    /// <summary>Sends the event to each client that registered it; returns how many got it.</summary>
    public int Trigger(int zid, string art)
    {
        var zug = layout.Elements("zug").FirstOrDefault(z => (int)z.Attribute("zid") == zid);
        if (zug == null) return 0;
        var line = Line(new XElement("ereignis", new XAttribute("art", art), zug.Attributes()));
        List<Client> targets;
        lock (clients) targets = clients.Where(c => c.Ereignisse.Contains((zid, art))).ToList();
        foreach (var c in targets) Send(c, line);
        return targets.Count;
    }

    private static void Send(Client client, string text)
    {
        lock (client) client.Writer.WriteLine(text);
    }

    private static string Status(int code, string text) => Line(new XElement("status", new XAttribute("code", code), text));

    private static string Line(XElement e) => e.ToString(SaveOptions.DisableFormatting);

    private static string Open(XElement e) => Line(new XElement(e.Name, e.Attributes(), "")).Replace("</" + e.Name + ">", "");

    private static string List(string name, IEnumerable<string> lines, params XAttribute[] attributes)
    {
        var lineList = new[] { Open(new XElement(name, attributes)) }.Concat(lines).Append("</" + name + ">");
        return string.Join(Environment.NewLine, lineList);
    }
}

public static class Program
{
    public static void Main(string[] args)
    {
        var file = args.Length > 0 ? args[0] : Path.Combine(AppContext.BaseDirectory, "layout.xml");
        var sim = new StsSimulator(file);
        sim.Start();
        Console.WriteLine("STS stand-in listening on port 3691. Type: ereignis <zid> <art>, or quit.");
        string line;
        while ((line = Console.ReadLine()) != null && line != "quit")
        {
            var parts = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length == 3 && parts[0] == "ereignis" && int.TryParse(parts[1], out var zid))
                Console.WriteLine($"ereignis sent to {sim.Trigger(zid, parts[2])} client(s)");
            else if (parts.Length > 0)
                Console.WriteLine("Type: ereignis <zid> <art>, or quit.");
        }
        sim.Stop();
    }
}
