using System;
using System.IO;
using ELROREX.CyroVan.Protocol;
using Google.Protobuf;
using Google.Protobuf.WellKnownTypes;

// Builds an order, writes it length-delimited to a stream, reads it back and prints it.
var order = new ProtoServerOrder { Order = 1, ID = 42, OneTimePassword = "123456" };
order.Arguments.Add(Any.Pack(new StringValue { Value = "api-key" }));

using var stream = new MemoryStream();
order.WriteDelimitedTo(stream);
stream.Position = 0;
var read = ProtoServerOrder.Parser.ParseDelimitedFrom(stream);
Console.WriteLine(read);
Console.WriteLine($"Argument 0: {read.Arguments[0].Unpack<StringValue>().Value}");
