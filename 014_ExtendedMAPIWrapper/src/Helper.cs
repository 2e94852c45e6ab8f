/*
 * Sends one email through Extended MAPI in a single call. It logs on, finds the default message
 * store and its outbox, creates a message there, adds To, Cc and Bcc recipients, sets the subject,
 * attaches files, sets an HTML body and submits. Each recipient is first resolved through the
 * address book and falls back to an SMTP one-off entry when resolution returns one particular
 * error code. LoadFile and ReadFully supply the bytes for attachments sent by value, and
 * getFileName supplies their names. The steps depend on each other in order: session, then store,
 * then folder, then message, and only then recipients, properties and submission.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.IO;

using MAPI33;
using MAPI33.MapiTypes;

namespace ExtendedMAPIWrapper
{
    /// <summary>
    /// The ProgId attribute sets the name under which COM clients can create this class.
    /// </summary>
    [ProgId("MapiWrapperWrapper.Helper")]
    public class Helper
    {
        /// <summary>
        /// Slot indices into each ADRENTRY's PropVals array. NUM_RECIP_PROPS is 4, which is the
        /// size of an ordinary entry. It is also the index of the fifth slot that one-off entries
        /// add for PR_ENTRYID.
        /// </summary>
        enum oneoff
        {
            _DISPLAY_NAME = 0,
            _ADDRTYPE,
            _EMAIL_ADDRESS,
            _RECIPIENT_TYPE,
            NUM_RECIP_PROPS
        }
        /// <summary>
        /// This method will send the email based on the properties passed
        /// </summary>
        public void SendEmail(string from,string to,string cc, string bcc, string subject, string body, string attachment, bool attachByVal,string MAPIProfileName)
        {
            string _attch = attachment;
            string[] _atchArr = null;
            Error hRes;
            IMAPISession pIMAPISession;
            MAPI.TYPE ObjType;
            IUnknown pIUnknown;
            IMAPITable pIMAPITable;
            ENTRYID pEID = null;
            Tags[] pPropTagArray;
            IMsgStore pIMsgStore;
            ENTRYID pInboxID = null;
            Value[,] pRows;
            ENTRYID Recipient;
            Value[] pDefStoreID;
            
            IMAPIFolder pIMAPIFolder;
            IMessage pIMessage;
            IAttachment pIAttach;
            IAddrBook pIAddrBook;
            ADRENTRY[] pAdrEntry;
            SPropProblem[] pSPpropProblems;
            Value[] pPropArray;
            // Trailing spaces and semicolons are trimmed, then the list is split on ';' with empty
            // entries kept; the attachment loop skips them later. Entries are not trimmed, so
            // "a.txt; b.txt" passes " b.txt", with its leading space, to File.Exists.
            if (_attch != null)
            {
                _atchArr = _attch.TrimEnd(new[] { ' ', ';' }).Split(';');
            }
            hRes = MAPI.Initialize(null);
            // A non-empty profile name selects that profile; otherwise null is passed. LOGON_UI
            // lets MAPI show its logon dialog.
            if (MAPIProfileName != null && MAPIProfileName!="")
            {
                hRes = MAPI.LogonEx(IntPtr.Zero, MAPIProfileName, null, MAPI.FLAGS.LOGON_UI | MAPI.FLAGS.EXTENDED | MAPI.FLAGS.NO_MAIL, out pIMAPISession);
            }
            else
            {
                hRes = MAPI.LogonEx(IntPtr.Zero, null, null, MAPI.FLAGS.LOGON_UI | MAPI.FLAGS.EXTENDED | MAPI.FLAGS.NO_MAIL, out pIMAPISession);
            }
            // A failed logon throws with the MAPI error text. After this, SubmitMessage is the
            // only call whose result is checked.
            if (hRes != Error.SUCCESS)
                throw new Exception("Error: " + hRes);
            hRes = pIMAPISession.GetMsgStoresTable(IMAPISession.FLAGS.NONE, out pIMAPITable);
            // The column order fixes the row layout read below: column 0 is the store's entry ID
            // and column 1 is its default-store flag.
            pPropTagArray = new Tags[]{
                Tags.PR_ENTRYID,
                Tags.PR_DEFAULT_STORE
            };
            
            pIMAPITable.SetColumns(pPropTagArray, IMAPITable.FLAGS.NONE);
            // At most 50 store rows are read, and the loop keeps the first one flagged as default.
            // If none is flagged, pEID stays null going into OpenEntry.
            hRes = pIMAPITable.QueryRows(50, IMAPITable.FLAGS.NONE, out pRows);
            pIMAPITable.Dispose();
            for (int i = 0; i <= pRows.GetUpperBound(0); i++)
            {
                Boolean bDefault = ((MapiTypes.MapiBoolean)pRows[i,1]).Value;
                if (bDefault)
                {
                    pEID = new ENTRYID(((MapiTypes.MapiBinary)pRows[i, 0]).Value);
                    break;
                }
            }

            hRes = pIMAPISession.OpenEntry(pEID, Guid.Empty, IMAPISession.FLAGS.MODIFY, out ObjType, out pIUnknown);
            pIMsgStore = (IMsgStore)pIUnknown;
            pIUnknown.Dispose();
            
            // Asks the store for its outbox folder's entry ID. Only one tag is requested, so
            // pInboxID ends up holding that single returned value.
            pPropTagArray = new Tags[] { Tags.PR_IPM_OUTBOX_ENTRYID };
            pDefStoreID = new Value[0];
            hRes = pIMsgStore.GetProps(pPropTagArray, MAPIProp.FLAGS.NONE, out pDefStoreID);
            for (int j = 0; j < pDefStoreID.Length;j++)
             {
                pInboxID = new ENTRYID(((MapiTypes.MapiBinary)pDefStoreID[j]).Value);
            }
            hRes = pIMsgStore.OpenEntry(pInboxID, Guid.Empty, MsgStore.FLAGS.MODIFY, out ObjType, out pIUnknown);
            pIMAPIFolder = (IMAPIFolder)pIUnknown;
            pIUnknown.Dispose();
            // The new message is created inside the outbox folder. The address book is opened next
            // so that each recipient can be resolved against it.
            hRes = pIMAPIFolder.CreateMessage(Guid.Empty, IMAPIFolder.FLAGS.NONE, out pIMessage);
            hRes = pIMAPISession.OpenAddressBook(IntPtr.Zero, Guid.Empty, IMAPISession.FLAGS.NONE, out pIAddrBook);

            // A null or empty To leaves this array empty, so no To recipient is added. Splitting
            // with StringSplitOptions.None means "a;;b" yields an empty middle entry that still
            // goes through resolution.
            string[] _arrTo = new string[0];
            if (!String.IsNullOrEmpty(to))
            {
                // Trailing spaces and semicolons are trimmed here. The Cc and Bcc lists below are
                // trimmed too, and their empty entries are dropped.
                _arrTo = to.TrimEnd(new[] { ' ', ';' }).Split(new[] { ";" }, StringSplitOptions.None);
            }

            // Each address becomes its own one-row ADRENTRY: display name and email address both
            // hold the trimmed text, the address type is "EX", and the recipient type is 1. The Cc
            // and Bcc blocks repeat this with types 2 and 3.
            foreach (string _to in _arrTo)
            {
                to = _to.Trim();
                pAdrEntry = new ADRENTRY[1];
                pAdrEntry[0] = new ADRENTRY((int)oneoff.NUM_RECIP_PROPS);
                pAdrEntry[0].PropVals[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, to);
                pAdrEntry[0].PropVals[(int)oneoff._ADDRTYPE] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, "EX");
                pAdrEntry[0].PropVals[(int)oneoff._EMAIL_ADDRESS] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, to);
                pAdrEntry[0].PropVals[(int)oneoff._RECIPIENT_TYPE] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, (Int32)0x1);
                // ResolveName takes pAdrEntry by ref, so on return the array may hold the entry as
                // the address book resolved it.
                hRes = pIAddrBook.ResolveName(IntPtr.Zero, AddrBook.FLAGS.NONE, null, ref pAdrEntry);
                // Only this one error code triggers the fallback. CreateOneOff builds an SMTP
                // entry ID, and a five-slot entry carries it in the NUM_RECIP_PROPS slot. Any
                // other result passes the entry on as ResolveName left it.
                if ((Int32)hRes == (Int32)(-2147221233))
                {
                    hRes = pIAddrBook.CreateOneOff(to, "SMTP", to, AddrBook.FLAGS.NONE, out Recipient);
                    pAdrEntry[0] = new ADRENTRY((Int32)oneoff.NUM_RECIP_PROPS + 1);
                    pAdrEntry[0].PropVals[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, to);
                    pAdrEntry[0].PropVals[(int)oneoff._ADDRTYPE] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, "SMTP");
                    pAdrEntry[0].PropVals[(int)oneoff._EMAIL_ADDRESS] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, to);
                    pAdrEntry[0].PropVals[(int)oneoff._RECIPIENT_TYPE] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, (Int32)0x1);
                    pAdrEntry[0].PropVals[(int)oneoff.NUM_RECIP_PROPS] = new MapiTypes.MapiBinary(Tags.PR_ENTRYID, Recipient.ab);
                }



                // Called once per address, so every recipient is added to the message in its own
                // call.
                hRes = pIMessage.ModifyRecipients(Message.FLAGS.KEYPART_ONLY, pAdrEntry);
            }
            // Same per-address steps as To, with recipient type 2.
            if ((cc != "") && (cc != null))
            {
                string[] arrCc = cc.TrimEnd(new[] { ' ', ';' }).Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries);



                foreach (string _cc in arrCc)
                {
                    cc = _cc.Trim();
                    pAdrEntry = new ADRENTRY[1];
                    pAdrEntry[0] = new ADRENTRY((int)oneoff.NUM_RECIP_PROPS);
                    pAdrEntry[0].PropVals[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, cc);
                    pAdrEntry[0].PropVals[(int)oneoff._ADDRTYPE] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, "EX");
                    pAdrEntry[0].PropVals[(int)oneoff._EMAIL_ADDRESS] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, cc);
                    pAdrEntry[0].PropVals[(int)oneoff._RECIPIENT_TYPE] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, (Int32)0x2);
                    hRes = pIAddrBook.ResolveName(IntPtr.Zero, AddrBook.FLAGS.NONE, null, ref pAdrEntry);
                    if ((Int32)hRes == (Int32)(-2147221233))
                    {
                        hRes = pIAddrBook.CreateOneOff(cc, "SMTP", cc, AddrBook.FLAGS.NONE, out Recipient);
                        pAdrEntry[0] = new ADRENTRY((Int32)oneoff.NUM_RECIP_PROPS + 1);
                        pAdrEntry[0].PropVals[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, cc);
                        pAdrEntry[0].PropVals[(int)oneoff._ADDRTYPE] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, "SMTP");
                        pAdrEntry[0].PropVals[(int)oneoff._EMAIL_ADDRESS] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, cc);
                        pAdrEntry[0].PropVals[(int)oneoff._RECIPIENT_TYPE] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, (Int32)0x2);
                        pAdrEntry[0].PropVals[(int)oneoff.NUM_RECIP_PROPS] = new MapiTypes.MapiBinary(Tags.PR_ENTRYID, Recipient.ab);
                    }
                   
                    

                    hRes = pIMessage.ModifyRecipients(Message.FLAGS.KEYPART_ONLY, pAdrEntry);
                }
            }
            // Same per-address steps as To, with recipient type 3.
            if ((bcc != "") && (bcc != null))
            {
                
                string[] arrBcc = bcc.TrimEnd(new[] { ' ', ';' }).Split(new[] { ";" }, StringSplitOptions.RemoveEmptyEntries);
                foreach (string _bcc in arrBcc)
                {
                    bcc = _bcc.Trim();
                    pAdrEntry = new ADRENTRY[1];
                    pAdrEntry[0] = new ADRENTRY((int)oneoff.NUM_RECIP_PROPS);
                    pAdrEntry[0].PropVals[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, bcc);
                    pAdrEntry[0].PropVals[(int)oneoff._ADDRTYPE] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, "EX");
                    pAdrEntry[0].PropVals[(int)oneoff._EMAIL_ADDRESS] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, bcc);
                    pAdrEntry[0].PropVals[(int)oneoff._RECIPIENT_TYPE] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, (Int32)0x3);
                    hRes = pIAddrBook.ResolveName(IntPtr.Zero, AddrBook.FLAGS.NONE, null, ref pAdrEntry);
                    if ((Int32)hRes == (Int32)(-2147221233))
                    {
                        hRes = pIAddrBook.CreateOneOff(bcc, "SMTP", bcc, AddrBook.FLAGS.NONE, out Recipient);
                        pAdrEntry[0] = new ADRENTRY((Int32)oneoff.NUM_RECIP_PROPS + 1);
                        pAdrEntry[0].PropVals[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, bcc);
                        pAdrEntry[0].PropVals[(int)oneoff._ADDRTYPE] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, "SMTP");
                        pAdrEntry[0].PropVals[(int)oneoff._EMAIL_ADDRESS] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, bcc);
                        pAdrEntry[0].PropVals[(int)oneoff._RECIPIENT_TYPE] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, (Int32)0x3);
                        pAdrEntry[0].PropVals[(int)oneoff.NUM_RECIP_PROPS] = new MapiTypes.MapiBinary(Tags.PR_ENTRYID, Recipient.ab);
                    }
                    hRes = pIMessage.ModifyRecipients(Message.FLAGS.KEYPART_ONLY, pAdrEntry);
                }
            }
           
            // An empty or null subject is replaced by a single space before it is set.
            if (subject == null || subject == "")
            {
                subject = " ";
            }
            pPropArray = new Value[1];
            // _DISPLAY_NAME is 0 here, so this simply fills the only slot of the one-element
            // array.
            pPropArray[(int)oneoff._DISPLAY_NAME] = new MapiTypes.MapiString(Tags.PR_SUBJECT, subject);
            hRes = pIMessage.SetProps( pPropArray, out pSPpropProblems);
            //Attachment Block
            
            
            if (_atchArr != null)
            {
                foreach (string _att in _atchArr)
                {
                    // Skips the empty pieces the split keeps, such as the middle one in
                    // "a.txt;;b.txt".
                    if (_att != null && _att != "")
                    {
                        int iAttnum;
                        // The attachment object is created before the file check, and the raw
                        // result code is printed to the console.
                        hRes = pIMessage.CreateAttach(Guid.Empty, IMessage.FLAGS.NONE, out iAttnum, out pIAttach);
                        
                        Console.WriteLine("Attachment Created: " + hRes.ToString());

                        pPropArray = new MapiTypes.Value[5];
                        if (File.Exists(_att))
                        {
                            // By-value entries (method 1) embed the bytes read by LoadFile.
                            // Otherwise (method 2), only the path is stored in PR_ATTACH_PATHNAME.
                            if (attachByVal)
                            {
                                pPropArray[0] = new MapiTypes.MapiInt32(Tags.PR_ATTACH_METHOD, 1);
                                pPropArray[1] = new MapiTypes.MapiBinary(Tags.PR_ATTACH_DATA_BIN, LoadFile(_att));
                            }
                            else
                            {
                                pPropArray[0] = new MapiTypes.MapiInt32(Tags.PR_ATTACH_METHOD, 2);
                                pPropArray[1] = new MapiTypes.MapiString(Tags.PR_ATTACH_PATHNAME, _att);
                            }
                            // All three name properties get the text after the last backslash, so
                            // "C:\docs\a.pdf" gives "a.pdf".
                            pPropArray[2] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, getFileName(_att));//FILE NAME
                            pPropArray[3] = new MapiTypes.MapiString(Tags.PR_ATTACH_LONG_FILENAME, getFileName(_att));//FILE NAME
                            pPropArray[4] = new MapiTypes.MapiString(Tags.PR_ATTACH_FILENAME, getFileName(_att));//FILE NAME
                            hRes = pIAttach.SetProps(pPropArray, out pSPpropProblems);
                            // SaveChanges commits the attachment's properties to the message
                            // before the attachment object is released.
                            hRes = pIAttach.SaveChanges(MAPIProp.FLAGS.NONE);
                            pIAttach.Dispose();
                        }
                        else
                        {
                            // A missing file aborts the whole send: the message, address book,
                            // folder and store are released, then the exception is thrown, so
                            // nothing is submitted.
                            pIMessage.Dispose();
                            pIAddrBook.Dispose();
                            pIMAPIFolder.Dispose();
                            pIMsgStore.Dispose();
                            throw new Exception("Cannot find Attachment :" + _att);
                        }
                    }
                }
            }

            //Body
            if (!String.IsNullOrEmpty(body))
            {
                // Example: "<html>x</html>\r\nfooter" becomes "<html>x</html>footer". IndexOf then
                // returns 7, and Substring(0, 14) keeps "<html>x</html>", since 7 is the length of
                // "</html>". A match at index 0 is not cut, because the test is > 0, and a body
                // without "</html>" is kept whole.
                body = body.Replace("</html>\r\n", "</html>");
                int indexOfbodyEnd = body.IndexOf("</html>");
                if (indexOfbodyEnd > 0)
                {
                    body = body.Substring(0, (indexOfbodyEnd + 7));
                }
            }
            

            pPropArray = new Value[1];
        // Set Conetent (Message Body)
            pPropArray[0] = new MapiTypes.MapiString(Tags.PR_BODY_HTML, body);//BODY
            hRes = pIMessage.SetProps( pPropArray, out pSPpropProblems);
            pPropArray = new Value[1];
            // PR_DELETE_AFTER_SUBMIT set to true has the message removed after it is sent instead
            // of a copy being kept.
            pPropArray[0] = new MapiTypes.MapiBoolean(Tags.PR_DELETE_AFTER_SUBMIT, true);
            hRes = pIMessage.SetProps( pPropArray, out pSPpropProblems);
            // A failed submission throws before any of the cleanup below runs.
            hRes = pIMessage.SubmitMessage(Message.FLAGS.NONE);
            if (hRes != Error.SUCCESS)
                throw new Exception("Error: " + hRes);
            
            // Objects opened through the session are released before Logoff, the session's Dispose
            // and Uninitialize end the MAPI session.
            pIAddrBook.Dispose();
            pIMessage.Dispose();
            pIMAPIFolder.Dispose();
            pIMsgStore.Dispose();
            pIMessage = null;
            pIMAPISession.Logoff(IntPtr.Zero, IMAPISession.FLAGS.NONE);
            pIMAPISession.Dispose();
            MAPI.Uninitialize();
                
            Console.WriteLine("Message Successfully Sent");
        }

        /// <summary>
        /// Opens the file read-only and returns all its bytes through ReadFully. The stream is
        /// closed after the read completes.
        /// </summary>
        private byte[] LoadFile(string _FileName)
        {
            FileStream fs = new FileStream(_FileName, System.IO.FileMode.Open, FileAccess.Read);
            byte[] data_byte = ReadFully(fs);
            fs.Close();

            return data_byte;

        }

        /// <summary>
        /// Reads in 32 KB chunks until Read returns 0, collecting the data in a MemoryStream. For a
        /// 70000-byte file the reads return 32768, 32768, 4464 and then 0, and the returned array
        /// holds 70000 bytes.
        /// </summary>
        private static byte[] ReadFully(Stream stream)
        {
            byte[] buffer = new byte[32768];
            using (MemoryStream ms = new MemoryStream())
            {
                while (true)
                {
                    int read = stream.Read(buffer, 0, buffer.Length);
                    if (read <= 0)
                        return ms.ToArray();
                    ms.Write(buffer, 0, read);
                }
            }
        }
        /// <summary>
        /// Removes everything up to and including the last backslash. With no backslash,
        /// LastIndexOf gives -1, so Remove(0, 0) returns the whole string.
        /// </summary>
        public static string getFileName(string Path)
        {
            return (Path.Remove(0, Path.LastIndexOf("\\") + 1));
        }

    }



}
