/*
 * Checks that the T4Proto messages survive serialization: a client order submit goes to bytes and
 * back, two server messages go through a length-delimited stream, and a oneof payload is replaced
 * and then cleared. Each comparison uses the generated value equality of the messages. The last
 * test uses reflection to check that every generated message class returns the same descriptor
 * object that its schema file lists.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Google.Protobuf;
using Google.Protobuf.Reflection;
using Google.Protobuf.WellKnownTypes;
using T4Proto.V1.Account;
using T4Proto.V1.Common;
using T4Proto.V1.Market;
using T4Proto.V1.Orderrouting;
using T4Proto.V1.Service;
using Xunit;

public class ProtoTests
{
    /// <summary>
    /// Builds a new MarketDetails on each call, so the stream test can use separate but equal
    /// copies as a top-level payload and inside the snapshot.
    /// </summary>
    static MarketDetails Details()
    {
        var details = new MarketDetails
        {
            MarketId = "XCME_C ZC (H27)",
            ExchangeId = "CME_C",
            ContractId = "ZC",
            ContractType = ContractType.Future,
            StrategyType = StrategyType.CalendarSpread,
            PointValue = new T4Proto.V1.Common.Decimal { Value = "50" },
            MinPriceIncrement = new Price { Value = "0.25" },
            MinCabPrice = new Price { Value = "0.125" },
            LastTradingDate = Timestamp.FromDateTime(new DateTime(2027, 3, 12, 0, 0, 0, DateTimeKind.Utc)),
            StrategyRatio = 1.5,
            MaintMargin = 1200.0,
        };
        details.Legs.Add(new MarketDetails.Types.LegItem { MarketId = "XCME_C ZC (H27)", Volume = 1, Price = new Price { Value = "451.25" } });
        // The second leg sets Delta and no Price, and its negative Volume is checked after the
        // round trip as the sequence 1, -1.
        details.Legs.Add(new MarketDetails.Types.LegItem { MarketId = "XCME_C ZC (K27)", Volume = -1, Delta = "-1" });
        return details;
    }

    [Fact]
    public void ClientMessageRoundTripsThroughBytes()
    {
        var submit = new OrderSubmit { AccountId = "ACC1", MarketId = "XCME_C ZC (H27)", UserId = "" };
        // MaxShow is set to its default of 0 while MaxVolume and StopPrice are never set, so the
        // presence checks below can tell "set to default" apart from "never set".
        submit.Orders.Add(new OrderSubmit.Types.Order
        {
            BuySell = BuySell.Sell,
            PriceType = PriceType.Limit,
            TimeType = TimeType.Normal,
            Volume = 3,
            LimitPrice = new Price { Value = "451.25" },
            MaxShow = 0,
        });
        var sent = new ClientMessage { OrderSubmit = submit };

        var received = ClientMessage.Parser.ParseFrom(sent.ToByteArray());

        Assert.Equal(ClientMessage.PayloadOneofCase.OrderSubmit, received.PayloadCase);
        // Message equality compares field values, so this passes only if every field, the nested
        // order included, came back unchanged.
        Assert.Equal(sent, received);
        var order = received.OrderSubmit.Orders.Single();
        Assert.Equal(BuySell.Sell, order.BuySell);            // a negative enum value survives the wire
        Assert.True(received.OrderSubmit.HasUserId);          // proto3 optional: set to its default, still present
        Assert.True(order.HasMaxShow);
        Assert.False(order.HasMaxVolume);
        Assert.Null(order.StopPrice);
    }

    [Fact]
    public void ServerMessageCarriesMarketDetailsAndAccountSnapshotThroughAStream()
    {
        var snapshot = new AccountSnapshot { AccountId = "ACC1", Status = AccountStatus.Ok, LastUpdateSupplied = 42 };
        snapshot.Messages.Add(new AccountSnapshotMessage { AccountDetails = new AccountDetails { AccountId = "ACC1" } });
        snapshot.Messages.Add(new AccountSnapshotMessage { AccountPosition = new AccountPosition { AccountId = "ACC1", MarketId = "XCME_C ZC (H27)", Buys = 2, Sells = 1, Rpl = -12.5 } });
        snapshot.Messages.Add(new AccountSnapshotMessage { MarketDetails = Details() });
        var sent = new[] { new ServerMessage { MarketDetails = Details() }, new ServerMessage { AccountSnapshot = snapshot } };

        // WriteDelimitedTo puts a length prefix before each message, so the two can be read back
        // one at a time from the same stream.
        var stream = new MemoryStream();
        foreach (var message in sent) message.WriteDelimitedTo(stream);
        // The stream must be rewound before reading, or the first ParseDelimitedFrom would start
        // at the end of the written data.
        stream.Position = 0;
        // The Select over sent only reads as many messages as were written, and ToArray reads them
        // in the order they were written.
        var received = sent.Select(_ => ServerMessage.Parser.ParseDelimitedFrom(stream)).ToArray();

        Assert.Equal(sent, received);
        Assert.Equal(ServerMessage.PayloadOneofCase.MarketDetails, received[0].PayloadCase);
        var details = received[0].MarketDetails;
        Assert.Equal("50", details.PointValue.Value);
        Assert.Equal("0.125", details.MinCabPrice.Value);
        // StrikePrice is never set in Details, so it stays a null message field.
        Assert.Null(details.StrikePrice);
        Assert.Equal(new[] { 1, -1 }, details.Legs.Select(l => l.Volume));
        Assert.Equal(ServerMessage.PayloadOneofCase.AccountSnapshot, received[1].PayloadCase);
        Assert.Equal(new[] { AccountSnapshotMessage.PayloadOneofCase.AccountDetails, AccountSnapshotMessage.PayloadOneofCase.AccountPosition, AccountSnapshotMessage.PayloadOneofCase.MarketDetails },
                     received[1].AccountSnapshot.Messages.Select(m => m.PayloadCase).ToArray());
        Assert.Equal(-12.5, received[1].AccountSnapshot.Messages[1].AccountPosition.Rpl);
    }

    [Fact]
    public void SettingAnotherPayloadReplacesTheFirst()
    {
        var message = new ServerMessage { MarketDetails = Details() };
        // Both properties belong to the same payload oneof, so this assignment drops MarketDetails
        // and only the snapshot is serialized.
        message.AccountSnapshot = new AccountSnapshot { AccountId = "ACC1" };

        var received = ServerMessage.Parser.ParseFrom(message.ToByteArray());

        Assert.Equal(ServerMessage.PayloadOneofCase.AccountSnapshot, received.PayloadCase);
        Assert.Null(received.MarketDetails);
        received.ClearPayload();
        Assert.Equal(ServerMessage.PayloadOneofCase.None, received.PayloadCase);
    }

    [Fact]
    public void EveryMessageClassAnswersWithItsOwnDescriptor()
    {
        // The hand-kept classes find their descriptor by position in their schema; a wrong index shows here.
        var files = ServiceReflection.Descriptor.Dependencies.Concat(new[] { ServiceReflection.Descriptor, EnumsReflection.Descriptor, PriceReflection.Descriptor });
        // Takes top-level message types plus one level of nested types and skips descriptors that
        // have no CLR class.
        foreach (var message in files.SelectMany(f => f.MessageTypes).SelectMany(m => new[] { m }.Concat(m.NestedTypes)).Where(m => m.ClrType != null))
        {
            // Reads the class's static Descriptor property. Assert.Same then requires the very
            // same object, not just an equal one.
            var own = (MessageDescriptor)message.ClrType.GetProperty("Descriptor", BindingFlags.Public | BindingFlags.Static).GetValue(null);
            Assert.Same(message, own);
        }
        // These counts are the numbers of payload alternatives in each envelope's first oneof, so
        // adding or dropping a case fails here.
        Assert.Equal(29, ServerMessage.Descriptor.Oneofs[0].Fields.Count);
        Assert.Equal(10, ClientMessage.Descriptor.Oneofs[0].Fields.Count);
    }
}
