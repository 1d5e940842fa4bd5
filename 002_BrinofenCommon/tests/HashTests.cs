/*
 * Checks that the hash helper hashes the UTF-8 bytes of text and returns lowercase hex. The é
 * takes two bytes in UTF-8.
 */
using Brinofen.Common.Security;
using Xunit;

namespace Brinofen.Common.Tests
{
    public class HashTests
    {
        [Fact]
        public void SHA1_of_the_UTF8_text_as_lowercase_hex()
        {
            Assert.Equal("f424452a9673918c6f09b0cdd35b20be8e6ae7d7", Hash.SHA1HashStringForUTF8String("café"));
        }
    }
}
