/*
 * Round-trips objects through SerializationHelper's binary and XML paths and checks XmlUtility's
 * offset stripping. Item is [Serializable] because binary serialisation requires it. Pen's Animal
 * property holds a Dog, so the XML calls must be given Dog as an extra type.
 */
using System;
using System.IO;
using Brinofen.Common.Serialization;
using Brinofen.Common.Xml;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class SerializationTests
    {
        [Serializable] public class Item { public int Id; public string Name; }
        public class Animal { }
        public class Dog : Animal { public int Legs { get; set; } }
        public class Pen { public Animal Value { get; set; } }

        [Fact]
        public void Binary_round_trip_for_a_varbinary_column()
        {
            var bytes = SerializationHelper.Serialise(new Item { Id = 7, Name = "x" });
            // A null fallback is passed because valid bytes are expected to deserialise.
            var back = SerializationHelper.TryDeserialise<Item>(bytes, null);
            Assert.Equal(7, back.Id);
            Assert.Equal("x", back.Name);
        }

        [Fact]
        public void TryDeserialise_gives_the_fallback_for_missing_or_bad_data()
        {
            var fallback = new Item();
            Assert.Same(fallback, SerializationHelper.TryDeserialise(null, fallback));
            // Three arbitrary bytes are not a valid stream, so the fallback itself must come back
            // instead of an exception.
            Assert.Same(fallback, SerializationHelper.TryDeserialise(new byte[] { 1, 2, 3 }, fallback));
        }

        [Fact]
        public void Xml_round_trip_with_extra_types_reuses_the_cached_serializer()
        {
            var types = new[] { typeof(Dog) };
            var xml = SerializationHelper.XmlSerialiseToString(new Pen { Value = new Dog { Legs = 3 } }, types);
            Assert.Contains("Dog", xml);
            using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml)))
                Assert.Equal(3, Assert.IsType<Dog>(SerializationHelper.XmlDeserialise<Pen>(stream, types).Value).Legs);
            // Two requests for Pen with the same types array must return the same serializer
            // instance.
            Assert.Same(SerializationHelper.CreateXmlSerializer<Pen>(types), SerializationHelper.CreateXmlSerializer<Pen>(types));
            // The document element is named after the serialised class.
            Assert.Equal("Item", new SerializationHelper().SerializeToXmlDocument(new Item()).DocumentElement.Name);
        }

        [Theory]
        [InlineData("<d>2020-01-02T03:04:05.1234567+10:00</d>", "<d>2020-01-02T03:04:05.1234567</d>")]
        [InlineData("<d>2020-01-02T03:04:05-06:00</d><e>2020-01-02T03:04:05+01:30</e>", "<d>2020-01-02T03:04:05</d><e>2020-01-02T03:04:05</e>")]
        [InlineData("<d>2020-01-02T03:04:05Z</d>", "<d>2020-01-02T03:04:05Z</d>")]
        [InlineData("<d>2020-01-02+10:00</d>", "<d>2020-01-02+10:00</d>")]
        public void RemoveUTCOffset_drops_only_offsets_after_a_full_datetime(string xml, string expected)
        {
            // Offsets are dropped only after a full date and time. A "Z" suffix and an offset
            // after a date alone are left as they are.
            Assert.Equal(expected, XmlUtility.RemoveUTCOffset(xml));
        }
    }
}
