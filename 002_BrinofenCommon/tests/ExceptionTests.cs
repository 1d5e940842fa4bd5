/*
 * Checks that MxDataException carries an error type taken from a numeric code, and that each Mx
 * exception type survives a BinaryFormatter round trip with its type and message intact.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using Brinofen.Common.Exceptions;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class ExceptionTests
    {
        [Fact]
        public void MxDataException_carries_the_SQL_error_number_as_its_type()
        {
            var inner = new InvalidOperationException();
            // Casting the number 50007 must yield the BadgeNoAlreadyExists member, as the next
            // assertion requires.
            var ex = new MxDataException("dup", (MxDataException.ErrorType)50007, inner);
            Assert.Equal(MxDataException.ErrorType.BadgeNoAlreadyExists, ex.Error);
            Assert.Same(inner, ex.InnerException);
            // The constructor that takes only a message must leave the type as Unknown.
            Assert.Equal(MxDataException.ErrorType.Unknown, new MxDataException("x").Error);
        }

        [Theory]
        [InlineData(typeof(MxException))]
        [InlineData(typeof(MxConstraintException))]
        [InlineData(typeof(MxUniqueIndexException))]
        [InlineData(typeof(MxDataException))]
        [InlineData(typeof(MxPeriodCloseException))]
        [InlineData(typeof(MxMailException))]
        [InlineData(typeof(MxMissingTradingDayExceptionException))]
        public void Exceptions_survive_binary_serialization(Type type)
        {
            // Each listed type must have a public constructor that takes a single string message.
            var ex = (Exception)Activator.CreateInstance(type, "msg");
            var formatter = new BinaryFormatter();
            using (var stream = new MemoryStream())
            {
                formatter.Serialize(stream, ex);
                // The stream is rewound so that Deserialize reads from the first byte written.
                stream.Position = 0;
                var back = (Exception)formatter.Deserialize(stream);
                Assert.IsType(type, back);
                Assert.Equal("msg", back.Message);
            }
        }
    }
}
