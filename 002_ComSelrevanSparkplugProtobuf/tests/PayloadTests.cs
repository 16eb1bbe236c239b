/*
 * Checks that Sparkplug payload messages survive a protobuf round trip. Each test builds a
 * message, serializes it with ToByteArray and parses the bytes back with the generated parser. The
 * first test fills metrics of several value kinds plus a property set, then compares the whole
 * parsed message with the original. The second checks that a metric with only a name comes back
 * with no optional field or value case marked present.
 */
using Google.Protobuf;
using Xunit;
using Metric = Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric;
using PropertySet = Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertySet;
using PropertyValue = Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertyValue;

namespace Com.Cirruslink.Sparkplug.Protobuf.Tests
{
    public class PayloadTests
    {
        [Fact]
        public void PayloadWithMetricsOfSeveralTypesParsesBackEqual()
        {
            var quality = new PropertySet();
            quality.Keys.Add("Quality");
            quality.Values.Add(new PropertyValue { Type = 3, IntValue = 192 });
            var payload = new Payload { Timestamp = 1765800000000UL, Seq = 7 };
            payload.Metrics.Add(new Metric { Name = "Tank/Level", Alias = 1, Datatype = 10, DoubleValue = 12.5, Properties = quality });
            payload.Metrics.Add(new Metric { Name = "Count", Datatype = 3, IntValue = 42 });
            // ulong.MaxValue checks that the largest 64-bit value survives encoding unchanged.
            payload.Metrics.Add(new Metric { Name = "Total", Datatype = 8, LongValue = ulong.MaxValue });
            payload.Metrics.Add(new Metric { Name = "Running", Datatype = 11, BooleanValue = false });
            payload.Metrics.Add(new Metric { Name = "Label", Datatype = 12, StringValue = "ok" });
            payload.Metrics.Add(new Metric { Name = "Raw", Datatype = 17, BytesValue = ByteString.CopyFrom(1, 2, 3) });
            payload.Metrics.Add(new Metric { Name = "Missing", Datatype = 9, IsNull = true });

            var parsed = Payload.Parser.ParseFrom(payload.ToByteArray());

            Assert.Equal(payload, parsed);
            Assert.True(parsed.HasSeq);
            // Although the value is false, setting a oneof member selects its case and gives it
            // presence, so parsing keeps BooleanValue as the case.
            Assert.Equal(Metric.ValueOneofCase.BooleanValue, parsed.Metrics[3].ValueCase);
            Assert.True(parsed.Metrics[3].HasBooleanValue);
            Assert.Equal(192u, parsed.Metrics[0].Properties.Values[0].IntValue);
            // Index 6 sets IsNull but no value field, so its value case stays None.
            Assert.Equal(Metric.ValueOneofCase.None, parsed.Metrics[6].ValueCase);
            // Formatting goes through the descriptor of SparkplugBReflection.
            Assert.Contains("\"stringValue\": \"ok\"", parsed.ToString());
        }

        [Fact]
        public void MetricWithNoValueReportsNothingSet()
        {
            // Parsing the bytes back means the checks below see only what was written to the wire.
            var metric = Metric.Parser.ParseFrom(new Metric { Name = "Empty" }.ToByteArray());

            Assert.False(metric.HasIsNull);
            Assert.False(metric.HasDatatype);
            Assert.False(metric.HasIntValue);
            Assert.False(metric.HasLongValue);
            Assert.False(metric.HasDoubleValue);
            Assert.False(metric.HasStringValue);
            Assert.Equal(Metric.ValueOneofCase.None, metric.ValueCase);
        }
    }
}
