/*
 * Round-trip tests for the Blowfish cipher and the two scramblers, plus the two refusals of
 * Encrypter's caller check.
 */
using System;
using Evdavia.NET.Functions.General;
using Org.BouncyCastle.Crypto;
using Xunit;

namespace FunctionsGeneral.Tests
{
    public class FunctionsGeneralTests
    {
        [Fact]
        public void BlowfishRoundTripsWithItsKeyOnly()
        {
            clsBlowfish bf = new clsBlowfish();
            string plain = "C:\\Core\\BICore.exe<D3L!M!T3R>-RQU42";
            string key = "first key", other = "second key";
            bool hex = false;
            string cipher = bf.EncryptString(ref plain, ref key, ref hex, 10);
            Assert.NotEqual(plain, cipher);
            Assert.Equal(plain, bf.DecryptString(ref cipher, ref key, ref hex));

            string wrong = null;
            // A wrong key may throw InvalidCipherTextException, leaving wrong null, or return
            // other text; either way the result must not equal the plain text.
            try { wrong = bf.DecryptString(ref cipher, ref other, ref hex); }
            catch (InvalidCipherTextException) { }
            Assert.NotEqual(plain, wrong);
        }

        [Theory]
        [InlineData("XLGENIELICENSED")]
        [InlineData("Zoë Ödegaard 東京")]
        [InlineData("")]
        public void ScramblersRoundTrip(string text)
        {
            CAsciiUnicodeScrambler unicode = new CAsciiUnicodeScrambler("scramble key");
            Assert.Equal(text, unicode.UnScramble(unicode.Scramble(text)));

            CAsciiScrambler ascii = new CAsciiScrambler("scramble key");
            string scrambled = ascii.Scramble(text);
            // The ASCII scrambler's output is empty or decimal numbers separated by semicolons.
            Assert.Matches("^([0-9]+(;[0-9]+)*)?$", scrambled);
            Assert.Equal(text, ascii.UnScramble(scrambled));
        }

        [Fact]
        public void EncrypterRefusesCallersThatFailItsCheck()
        {
            // The parameterless constructor with "False" fails with the caller message.
            Exception ex = Assert.Throws<Exception>(() => new Encrypter().Encrypt("text", "False"));
            Assert.Equal("Invalid Encryption caller attempt.", ex.Message);

            object caller = this;
            // A caller passed by ref with "1234" and "True" fails with a different message, about
            // the call.
            ex = Assert.Throws<Exception>(() => new Encrypter(ref caller, "1234").Encrypt("text", "True"));
            Assert.Equal("Invalid Encryption call attempt.", ex.Message);
        }
    }
}
