/*
 * Checks Sellaro.Serialization round trips: gzip-compressed JSON for object graphs, JSON with
 * type-name mappings, the JSON string encoder, and the binary and file helpers. The nested classes
 * are fixtures. Till carries a cycle, boxed values, a dictionary, a UTC date, a decimal, an array,
 * and a non-serialised field that an [OnDeserialized] callback rebuilds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using Sellaro.Serialization;
using Xunit;

namespace Sellaro.Tests
{
    public class SerializationTests
    {
        [Serializable]
        public class Till
        {
            public string Name;
            public Till Next;
            public object Boxed;
            public Dictionary<string, int> Counts;
            public DateTime OpenedUtc;
            public decimal Float;
            public int[] Drawers;
            [NonSerialized] public string Label;

            [OnDeserialized]
            private void Restore(StreamingContext context)
            {
                // Runs after the fields are filled, so Name already holds the deserialised value.
                Label = "till " + Name;
            }
        }

        /// <summary>
        /// Counted and CountedTill each count runs of their own [OnDeserialized] callback, so a
        /// base callback running twice for the derived type would show up.
        /// </summary>
        [Serializable]
        public class Counted
        {
            public int BaseRuns;

            [OnDeserialized]
            protected void CountBase(StreamingContext context)
            {
                BaseRuns++;
            }
        }

        [Serializable]
        public class CountedTill : Counted
        {
            public int OwnRuns;

            [OnDeserialized]
            private void CountOwn(StreamingContext context)
            {
                OwnRuns++;
            }
        }

        [Serializable]
        public class Plain
        {
            public string Text;
        }

        [Fact]
        public void GzJsonKeepsCyclesBoxedValuesAndISerializableMembers()
        {
            var first = new Till { Name = "one", Boxed = 42, Counts = new Dictionary<string, int> { { "notes", 7 } }, OpenedUtc = new DateTime(2024, 5, 1, 9, 30, 0, DateTimeKind.Utc), Float = 150.25m, Drawers = new[] { 1, 2 } };
            // "two" points back at "one", making a cycle that the copy must rebuild as the same
            // object, not as a duplicated chain.
            first.Next = new Till { Name = "two", Next = first, Boxed = 'x' };

            var copy = first.SerializeToGzJson().DeserializeGzJson<Till>();

            Assert.Same(copy, copy.Next.Next);
            Assert.Equal("two", copy.Next.Name);
            // Boxed values keep their runtime type: 42 stays an int and 'x' stays a char.
            Assert.Equal(42, copy.Boxed);
            Assert.Equal('x', copy.Next.Boxed);
            Assert.Equal(7, copy.Counts["notes"]);
            Assert.Equal(first.OpenedUtc, copy.OpenedUtc);
            // The date's Utc kind must survive, not only its ticks.
            Assert.Equal(DateTimeKind.Utc, copy.OpenedUtc.Kind);
            Assert.Equal(150.25m, copy.Float);
            Assert.Equal(new[] { 1, 2 }, copy.Drawers);
            // The label was never written, so its value shows that the callback ran.
            Assert.Equal("till one", copy.Label);
        }

        [Fact]
        public void ABaseAndADerivedClassEachRunTheirOwnCallbackOnce()
        {
            var copy = new CountedTill().SerializeToGzJson().DeserializeGzJson<CountedTill>();

            Assert.Equal(1, copy.BaseRuns);
            Assert.Equal(1, copy.OwnRuns);
        }

        [Fact]
        public void MappedTypeNamesResolveOnlyThroughKnownTypes()
        {
            // Pretty output puts a space after each colon, and the Contains check below depends on
            // it.
            var settings = new JsonFormatterSettings { Pretty = true };
            settings.AddTypeMapping(typeof(Plain), "Old.Data.Plain, Old.Data, Version=1.0.0.0");

            var json = new Plain { Text = "a\"b" }.SerializeToJson(settings);

            Assert.Contains("\"$type\": \"Old.Data.Plain, Old.Data, Version=1.0.0.0\"", json);
            Assert.Equal("a\"b", ((Plain)json.DeserializeJson(new List<Type> { typeof(Plain) })).Text);
            // Without a known types list the mapped name cannot be resolved, so reading fails with
            // SerializationException.
            Assert.Throws<SerializationException>(() => json.DeserializeJson(null));
        }

        [Fact]
        public void JsonStringsEncodeAndDecode()
        {
            Assert.Equal("say \\\"hi\\\" c:\\\\tmp", JsonStringEncoder.Encode("say \"hi\" c:\\tmp"));
            Assert.Equal("say \"hi\" c:\\tmp\n\u00e9", JsonStringEncoder.Decode(" \"say \\\"hi\\\" c:\\\\tmp\\n\\u00e9\""));
        }

        [Fact]
        public void BinaryHelpersRoundTripAndTellWhatCantBeSerialized()
        {
            var bytes = new Plain { Text = "binary" }.Serialize();
            Assert.Equal("binary", bytes.Deserialize<Plain>().Text);
            // The test class itself has no [Serializable] attribute and is expected to report
            // false.
            Assert.False(new SerializationTests().CanBeSerialized());

            var folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "st-" + Guid.NewGuid().ToString("N"))).FullName;
            try
            {
                // SerializeToFile returns the path it wrote, and that file is read back as raw
                // bytes.
                var file = new Plain { Text = "file" }.SerializeToFile(Path.Combine(folder, "plain.bin"));
                Assert.Equal("file", File.ReadAllBytes(file).Deserialize<Plain>().Text);
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }
}
