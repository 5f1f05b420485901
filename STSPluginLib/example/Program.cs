/*
 * Connects to the simulator, registers as a plugin and prints the answer to each query it sends.
 * It then registers an arrival event for the first train and prints events until Enter is pressed.
 * The handler is attached before Connect, so events arriving after the connection is made reach
 * it. The ZID of the first listed train feeds the details, timetable and event calls.
 */
using System;
using System.Linq;
using STSPluginLib;
using STSPluginLib.XML;

// Short example: connects to the simulator on the host given (default localhost), registers,
// calls every command, registers an ereignis and prints what arrives until Enter is pressed.
var host = args.Length > 0 ? args[0] : "localhost";
using var connection = new STSPluginConnection(host);
connection.EreignisTriggered += e => Console.WriteLine("Event: " + e);
var greeting = connection.Connect();
// A null greeting is taken to mean no simulator answered, and the program exits with code 1 before
// any command is sent.
if (greeting == null)
{
    Console.WriteLine($"No simulator on {host}:3691.");
    return 1;
}
Console.WriteLine(greeting);
Console.WriteLine(connection.Register("STS Example", "ELROREX", "1.0", 1, "Short example of STSPluginLib"));
Console.WriteLine(connection.Simzeit("example"));
Console.WriteLine(connection.Anlageninfo());
var bahnsteige = connection.Bahnsteigliste();
Console.WriteLine(bahnsteige);
bahnsteige.Bahnsteige.ForEach(b => Console.WriteLine("  " + b));
var zugliste = connection.Zugliste();
Console.WriteLine(zugliste);
zugliste.Züge.ForEach(z => Console.WriteLine("  " + z));
// First throws InvalidOperationException if the train list is empty, so this needs at least one
// train in the layout.
var zug = zugliste.Züge.First();
Console.WriteLine(connection.Zugdetails(zug.ZID));
var fahrplan = connection.Zugfahrplan(zug.ZID);
Console.WriteLine(fahrplan);
fahrplan.Fahrplan.ForEach(f => Console.WriteLine($"  {f} (an {f.AnUhrzeit}, ab {f.AbUhrzeit})"));
var wege = connection.Wege();
Console.WriteLine(wege);
wege.Shapes.ForEach(s => Console.WriteLine("  " + s));
wege.Connections.ForEach(c => Console.WriteLine("  " + c));
connection.Ereignis(zug.ZID, STSEreignisArt.EINFAHRT);
Console.WriteLine($"Registered ereignis {STSEreignisArt.EINFAHRT} for ZID {zug.ZID}. Press Enter to disconnect.");
Console.ReadLine();
connection.Disconnect();
return 0;
