/*
 * Writes a ProtoServerOrder with two packed Any arguments to one stream twice, length-delimited,
 * and checks that both parses equal the original, that both arguments unpack, and that the
 * reflection class's first message type is this message's descriptor.
 */
using System.IO;
using ELROREX.CyroVan.Protocol;
using Google.Protobuf;
using Google.Protobuf.WellKnownTypes;
using Xunit;

public class ProtocolTests
{
    [Fact]
    public void OrderWithAllFieldsSurvivesDelimitedWriteAndParse()
    {
        var order = new ProtoServerOrder { Order = 7, ID = 99, OneTimePassword = "654321" };
        order.Arguments.Add(Any.Pack(new StringValue { Value = "key" }));
        order.Arguments.Add(Any.Pack(new Int64Value { Value = 12 }));
        using var stream = new MemoryStream();
        order.WriteDelimitedTo(stream);
        // The second copy checks that the length prefix stops the first parse exactly at its own
        // end, leaving the second message intact.
        order.WriteDelimitedTo(stream);
        stream.Position = 0;

        var first = ProtoServerOrder.Parser.ParseDelimitedFrom(stream);
        var second = ProtoServerOrder.Parser.ParseDelimitedFrom(stream);

        Assert.Equal(order, first);
        Assert.Equal(order, second);
        Assert.Equal("key", first.Arguments[0].Unpack<StringValue>().Value);
        Assert.Equal(12, first.Arguments[1].Unpack<Int64Value>().Value);
        // Assert.Same requires the identical descriptor object, not just an equal one.
        Assert.Same(ProtoServerOrderReflection.Descriptor.MessageTypes[0], ProtoServerOrder.Descriptor);
    }
}
