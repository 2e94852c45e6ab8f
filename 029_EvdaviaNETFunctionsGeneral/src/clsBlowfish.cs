namespace Evdavia.NET.Functions.General {
    using System;
    using System.Text;
    using Org.BouncyCastle.Crypto.Engines;
    using Org.BouncyCastle.Crypto.Paddings;
    using Org.BouncyCastle.Crypto.Parameters;

    // Blowfish (ECB, PKCS#7 padding) over the UTF-8 bytes of the text and key, written from its callers.
    // The cipher text is stored as one Windows-1252 character per byte: the callers turn it into
    // Asc/AscW lists (CAsciiScrambler) or read it back from byte lists decoded with code page 1252.
    public class clsBlowfish {

        private static readonly Encoding CipherChars = Encoding.GetEncoding(1252);

        // OutputInHex: True gives the cipher bytes as hex digits instead (every caller passes False).
        // ProgressStep: a progress interval; decryption does not take it, so the result does not depend on it.
        public string EncryptString(ref string Text, ref string Key, ref bool OutputInHex, long ProgressStep) {
            byte[] data = Run(true, Key, Encoding.UTF8.GetBytes(Text));
            return OutputInHex ? BitConverter.ToString(data).Replace("-", "") : CipherChars.GetString(data);
        }

        public string DecryptString(ref string Text, ref string Key, ref bool IsHex) {
            byte[] data = IsHex ? FromHex(Text) : CipherChars.GetBytes(Text);
            return Encoding.UTF8.GetString(Run(false, Key, data));
        }

        private static byte[] Run(bool encrypt, string key, byte[] input) {
            PaddedBufferedBlockCipher cipher = new PaddedBufferedBlockCipher(new BlowfishEngine(), new Pkcs7Padding());
            cipher.Init(encrypt, new KeyParameter(Encoding.UTF8.GetBytes(key)));
            return cipher.DoFinal(input);
        }

        private static byte[] FromHex(string hex) {
            byte[] bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++) {
                bytes[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
            }
            return bytes;
        }
    }
}
