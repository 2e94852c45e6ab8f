/*
 * Turns a string into reversible text made of semicolon-separated numbers. Scramble first passes
 * the value and the instance key to clsBlowfish.EncryptString, then writes each character of that
 * result as its code plus its zero-based position. UnScramble removes the position offset,
 * rebuilds the characters and hands them with the same key to clsBlowfish.DecryptString. The two
 * classes share this path and differ only in reading codes with Asc and Chr or with AscW and ChrW.
 * UnScramble expects text in the form that the same class's Scramble produced, with the same key.
 */
namespace Evdavia.NET.Functions.General {
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    
    
    public class CAsciiScrambler {
        
        // local scramble key
        private string mstrKey;

        public CAsciiScrambler(string Key) {
            this.mstrKey = Key;
        }
        
        public string Scramble(string Value) {
            clsBlowfish Enc = new clsBlowfish();
            string functionReturnValue;
            // Null or empty input gives an empty string without creating any cipher work, so null
            // never comes back.
            if (string.IsNullOrEmpty(Value)) {
                return string.Empty;
            }
            bool option = false;
            // The encoding runs on the encrypted result, so the numbers stand for the cipher text
            // rather than the plain value.
            functionReturnValue = this.StringToASCStreamString(Enc.EncryptString(ref Value, ref this.mstrKey, ref option, 10L));
            Enc = null;
            return functionReturnValue;
        }
        
        public string UnScramble(string Value) {
            clsBlowfish Dec = new clsBlowfish();
            string functionReturnValue;
            if (string.IsNullOrEmpty(Value)) {
                return string.Empty;
            }
            // Decoding must come before decryption, the reverse of the order in Scramble.
            string encrypted = this.ASCStreamStringToString(Value);
            bool option = false;
            functionReturnValue = Dec.DecryptString(ref encrypted, ref this.mstrKey, ref option);
            Dec = null;
            return functionReturnValue;
        }
        
        private string StringToASCStreamString(string DataString) {
            long I;
            int C;
            string S;
            
            // Returns a string of semicolon delimiters with
            // ASCII characters as its values
            S = string.Empty;
            
            // Convert the character to its ASCII value
            // and then add its position in the string
            var loopTo = (DataString.Length - 1);
            for (I = 0; I <= loopTo; I++) {
                C = checked((int)(Microsoft.VisualBasic.Strings.Asc(DataString.Substring((int)I, 1)) + I));
                S += C;
                
                // No delimiter after the last value
                if ((I != (DataString.Length - 1))) {
                    S += ";";
                }
            }
            return S;
        }
        
        private string ASCStreamStringToString(string DataString) {
            string T;
            string cm;
            double i;
            string[] Cm;
            
            // Returns a string of ASCII strings
            // of sequential characters
            T = string.Empty;
            
            // Split the semicolon delimiters into a string array
            cm = DataString;
            Cm = cm.Split(';');
            i = 0;
            var loopTo = Cm.GetUpperBound(0);
            for (long I = Cm.GetLowerBound(0); I <= loopTo; I++) {
                // Subtracting the counter i undoes the position added while encoding: "65;67"
                // gives 65-0=65 'A' and 67-1=66 'B', returning "AB".
                T += Microsoft.VisualBasic.Strings.Chr(System.Convert.ToInt32((System.Math.Round((Conversions.ToDouble(Cm[Conversions.ToInteger(I)]) - i)))));
                i += 1;
            }
            return T;
        }
    }
    
    /// <summary>
    /// Same flow as CAsciiScrambler, but AscW reads the UTF-16 code unit, so each value is between
    /// 0 and 65535 before the position is added.
    /// </summary>
    public class CAsciiUnicodeScrambler {
        
        // local scramble key
        private string mstrKey;
        
        public CAsciiUnicodeScrambler(string Key) {
            this.mstrKey = Key;
        }
        
        public string Scramble(string Value) {
            clsBlowfish Enc = new clsBlowfish();
            string functionReturnValue;
            if (string.IsNullOrEmpty(Value)) {
                return string.Empty;
            }
            bool option = false;
            functionReturnValue = this.StringToASCUnicodeStreamString(Enc.EncryptString(ref Value, ref this.mstrKey, ref option, 10L));
            Enc = null;
            return functionReturnValue;
        }

        public string UnScramble(string Value) {
            clsBlowfish Dec = new clsBlowfish();
            string functionReturnValue;
            if (string.IsNullOrEmpty(Value)) {
                return string.Empty;
            }
            string encrypted = this.ASCUnicodeStreamStringToString(Value);
            bool option = false;
            functionReturnValue = Dec.DecryptString(ref encrypted, ref this.mstrKey, ref option);
            Dec = null;
            return functionReturnValue;
        }
        
        private string StringToASCUnicodeStreamString(string DataString) {
            long I;
            int C;
            string S;
            
            // Returns a string of semicolon delimiters with
            // Unicode characters as its values
            S = string.Empty;
            
            // Convert the character to its Unicode value
            // and then add its position in the string
            var loopTo = (DataString.Length - 1);
            for (I = 0; I <= loopTo; I++) {
                C = checked((int)(Microsoft.VisualBasic.Strings.AscW(DataString.Substring((int)I, 1)) + I));
                S += C;
                
                // No delimiter after the last value
                if ((!(I == (DataString.Length - 1)))) {
                    S += ";";
                }
            }
            return S;
        }
        
        private string ASCUnicodeStreamStringToString(string DataString) {
            string T;
            string cm;
            double i;
            string[] Cm;
            
            // Returns a string of Unicode strings
            // of sequential characters
            T = string.Empty;
            
            // Split the semicolon delimiters into a string array
            cm = DataString;
            Cm = cm.Split(';');
            i = 0;
            var loopTo = Cm.GetUpperBound(0);
            for (long I = Cm.GetLowerBound(0); I <= loopTo; I++) {
                // ChrW gets the value after the offset is removed: "256;121" yields 256 and 120,
                // the original two characters.
                T += Microsoft.VisualBasic.Strings.ChrW(System.Convert.ToInt32((System.Math.Round((Conversions.ToDouble(Cm[Conversions.ToInteger(I)]) - i)))));
                i += 1;
            }
            return T;
        }
    }
}
