/*
 * Encodes a string in one of three prefixed forms after checking who is calling. Encrypt first
 * runs AssertCallerAllowed, which needs Caller and PinCode set, either through the two-argument
 * constructor or the setters. It then returns null or empty input unchanged, or picks a form from
 * ReturnAscii and the string's characters. A false ReturnAscii gives "ENCRYPT:" plus the
 * clsBlowfish result; a true one gives "SCRAM:" plus CAsciiScrambler output, or "SCRAM:MLS:" plus
 * CAsciiUnicodeScrambler output when a character is above 255.
 */
namespace Evdavia.NET.Functions.General {
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using System;
    using System.Reflection;
    
    
    public class Encrypter {
        
        /// <summary>
        /// Object whose runtime type's assembly is checked by AssertCallerAllowed; while it is
        /// null, every Encrypt call throws.
        /// </summary>
        private object mobjCaller;
        
        /// <summary>
        /// Must equal the joined pin parts, or Encrypt throws.
        /// </summary>
        private string mstrPin;
        
        public string PinCode {
            set {
                this.mstrPin = value;
            }
        }
        
        public object Caller {
            set {
                this.mobjCaller = value;
            }
        }

        /// <summary>
        /// ReturnAscii is read with Conversions.ToBoolean, so "True", "False" or numeric text work
        /// and other text throws; this read happens only for non-empty s.
        /// </summary>
        public string Encrypt(string s, string ReturnAscii) {
            string functionReturnValue;
            clsBlowfish enc;
            CAsciiScrambler asc;
            CAsciiUnicodeScrambler unic;
            string EncodedString;
            
            // Starting from the input means null or empty s is returned as is.
            EncodedString = s;
            
            try {
                // Throw an error if an inappropriate caller attempted
                // to make use of our encryption properties.
                this.AssertCallerAllowed();
                
                // Return string as is if it was's an empty one.
                if (!string.IsNullOrEmpty(s)) {
                    if (!((bool)(Conversions.ToBoolean(ReturnAscii)))) {
                        // Initialize our Blowfish Encryption engine and encrypt the string.
                        // Encryption call parameters are not defaulted fully as they
                        // are in most oder projects
                        enc = new clsBlowfish();
                        string key = "SCRAMBLE_KEY_PLACEHOLDER";
                        bool option = false;
                        // The result replaces s, so EncodedString is built from the encrypted
                        // text, not the input.
                        s = enc.EncryptString(ref s, ref key, ref option, 10L);
                        
                        // String was sucessfully encrypted
                        EncodedString = "ENCRYPT:" + s;
                    }
                    else if (this.ContainsNonAnsiCharacters(s, true, false)) {
                        // Reached when ContainsNonAnsiCharacters finds a code unit above 255; its
                        // errors are sunk and read as false, which sends the string to the plain
                        // scrambler instead.
                        unic = new CAsciiUnicodeScrambler("SCRAMBLE_KEY_PLACEHOLDER");
                        EncodedString = unic.Scramble(s);
                        EncodedString = "SCRAM:MLS:" + EncodedString;
                    }
                    else {
                        asc = new CAsciiScrambler("SCRAMBLE_KEY_PLACEHOLDER");
                        EncodedString = asc.Scramble(s);
                        EncodedString = "SCRAM:" + EncodedString;
                        // Plain scrambled text holds only the prefix, digits and semicolons, so a
                        // '-' can only come from a negative Asc value; the string is then redone
                        // with the Unicode scrambler, whose AscW values are never negative.
                        if (EncodedString.Contains("-")) {
                            unic = new CAsciiUnicodeScrambler("SCRAMBLE_KEY_PLACEHOLDER");
                            EncodedString = unic.Scramble(s);
                            EncodedString = "SCRAM:MLS:" + EncodedString;
                        }
                        
                    }
                }
                
                functionReturnValue = EncodedString;
            }
            catch (Exception ex) {
                // Errors from the caller check or the encoders are recorded with ProjectData and
                // passed on to the caller of Encrypt.
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                throw ex2;
            }
            finally {
                enc = null;
                asc = null;
                unic = null;
            }
            return functionReturnValue;
        }
        
        public Encrypter() {
        }
        
        /// <summary>
        /// Sets both values that AssertCallerAllowed checks, so Encrypt can be called without using
        /// the setters.
        /// </summary>
        public Encrypter(ref object Caller, string UsagePin) {
            this.mobjCaller = Caller;
            this.mstrPin = UsagePin;
        }
        
        private void AssertCallerAllowed() {
            if ((this.mobjCaller == null)) {
                throw new Exception("Invalid Encryption caller attempt.");
            }
            
            // CompareString with false compares binary and case-sensitive; the expected pin joins
            // the parts in the order 1, 3, 2.
            if ((Operators.CompareString(this.mstrPin, (this._part1() + (this._part3() + this._part2())), false) != 0)) {
                throw new Exception("Invalid Encryption call attempt.");
            }

            // The check uses the assembly that defines the Caller object's type, not the code that
            // called Encrypt.
            Assembly argAssm = this.mobjCaller.GetType().Assembly;
            // The company name must match exactly, case included.
            if (Operators.ConditionalCompareObjectNotEqual(this.GetAssemblyCompany(ref argAssm), "Evdavia (Pty) Ltd", false)) {
                throw new Exception("Invalid Encryption Caller");
            }
        }
        
        private object GetAssemblyCompany(ref Assembly Assm) {
            System.Reflection.AssemblyCompanyAttribute ac;
            
            try {
                // GetCustomAttribute returns null when the assembly has no company attribute;
                // ac.Company then throws and the catch passes it on, so Encrypt fails.
                ac = ((System.Reflection.AssemblyCompanyAttribute)(System.Reflection.AssemblyCompanyAttribute.GetCustomAttribute(Assm, typeof(System.Reflection.AssemblyCompanyAttribute))));
                return ac.Company;
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                throw ex2;
            }
            finally {
                ac = null;
            }
        }
        
        private string _part1() {
            return "PIN_PART_1_PLACEHOLDER";
        }
        
        private string _part2() {
            return "PIN_PART_2_PLACEHOLDER";
        }
        
        private string _part3() {
            return "PIN_PART_3_PLACEHOLDER";
        }
        
        /// <summary>
        /// Reports whether any UTF-16 code unit of TheString is above 255.
        /// </summary>
        private bool ContainsNonAnsiCharacters(string TheString, bool SinkErrors, bool ValueToReturOnError) {
            bool functionReturnValue;
            
            try {
                System.Text.Encoding type;
                type = System.Text.Encoding.Unicode;

                byte[] bytes;
                // Encoding.Unicode writes two bytes per code unit, low byte first, so odd indexes
                // hold the high bytes.
                bytes = type.GetBytes(TheString);

                string ret;
                ret = Conversions.ToString(false);
                
                int i;
                var loopTo = Information.UBound((Array)bytes, 1);
                // Starting at index 1 and stepping by 2 visits only high bytes. Example: "é"
                // (U+00E9) gives E9 00, so false; "Ā" (U+0100) gives 00 01, so true. An empty
                // string has no bytes and returns false.
                for (i = (Information.LBound((Array)bytes, 1) + 1); i <= loopTo; i += 2) {
                    if ((bytes[i] != 0)) {
                        ret = Conversions.ToString(true);
                        break;
                    }
                }
                // ret carries the result as "True" or "False" text and is turned back into a bool
                // here.
                functionReturnValue = Conversions.ToBoolean(ret);
            }
            catch (Exception ex) {
                ProjectData.SetProjectError(ex);
                Exception ex2 = ex;
                // With SinkErrors set, an exception yields ValueToReturOnError and the project
                // error is cleared; otherwise it is rethrown.
                if (SinkErrors) {
                    functionReturnValue = ValueToReturOnError;
                    ProjectData.ClearProjectError();
                }
                else {
                    throw ex2;
                }
            }
            return functionReturnValue;
        }
    }
}
