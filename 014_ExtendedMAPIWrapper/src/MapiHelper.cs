/*
 * Sends mail through an Extended MAPI session using the MAPI33 library, and reads a MAPI message
 * back into an EmailMessage. SendMapiMessage initializes MAPI, logs on with the default profile,
 * finds the default store and its outbox, and creates a message there. AddRecipeints resolves To,
 * Cc and Bcc against the address book, falling back to one-off SMTP entries. The send path then
 * sets subject, body, importance and file attachments, saves and submits the message, and tears
 * the session down. ResolveName resolves a display name on a caller's session and passes the
 * resulting entry IDs through GetEntryIdsFromABEntries and NormalizeAddressEnties to get a name
 * and an address. The three enums are index maps into property arrays, so their order must match
 * the order in which those arrays are filled.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using MAPI33;

namespace ExtendedMAPIWrapper
{
    public class MapiHelper
    {
        
        #region MapiVars

        /// <summary>
        /// Priority strings. SendMapiMessage compares EmailMessage.Priority against these after
        /// ToUpper, and HydrateEmailMessage writes them back. They correspond to importance values
        /// 2, 1 and 0.
        /// </summary>
        private const String High = "HIGH";
        private const String Medium = "MEDIUM";
        private const String Low = "LOW";

        /// <summary>
        /// Format strings. Only a Format equal to "HTML" after upper-casing gets an HTML body; any
        /// other value is sent as plain text. HydrateEmailMessage sets one of these depending on
        /// which body property came back as a string.
        /// </summary>
        private const String Html = "HTML";
        private const String Text = "TEXT";

        /// <summary>
        /// Address types written to PR_ADDRTYPE. Recipients are first built as "EX" entries, and a
        /// one-off entry created after a failed resolve uses "SMTP".
        /// </summary>
        private const String Ex = "EX";
        private const String Smtp = "SMTP";
        /// <summary>
        /// Positions of the values returned by the GetProps call in HydrateEmailMessage. Each
        /// member must sit at the same index as its tag in that proptags array; for example,
        /// Subject is 4 and proptags[4] is PR_SUBJECT. NumProps equals the array size of 10.
        /// </summary>
        enum MessagePropertyVals
        {
            SenderName = 0,
            ReceivedByName,
            BodyHtml,
            Body,
            Subject,
            Importance,
            DisplayCc,
            DisplayBcc,
            SentRepEmailAddr,
            RcvdRepEmailAddr,
            NumProps
        }


        /// <summary>
        /// Slots in an ADRENTRY's PropVals used when building recipients. NumRecipProps (4) also
        /// serves as the index of the fifth slot, which holds PR_ENTRYID in the five-value entries
        /// built for one-off recipients.
        /// </summary>
        enum PropertyVals
        {
            DisplayName = 0,
            AddrType,
            EmailAddress,
            RecipientType,
            NumRecipProps
        }

        /// <summary>
        /// Indexes into the seven-value property array set on each new attachment. NumProps equals
        /// 7, the length of that array.
        /// </summary>
        enum AttachPropertyVals
        {
            AttachMethod = 0,
            AttachPathName,
            AttachLongPathName,
            AttachFileName,
            AttachLongFileName,
            DisplayName,
            RenderingPosition,
            NumProps
        }
        #endregion

        #region mapi
        /// <summary>
        /// Instances carry no state; every method works only on its arguments and locals.
        /// </summary>
        public MapiHelper()
        {
        }

        /// <summary>
        /// Sends the message through the outbox of the default store of the user's mail profile.
        /// </summary>
        /// <param name="emsg">EmailMessage</param>
        /// <returns>Boolean indicating whether the operation was successful or not</returns>
        public bool SendMapiMessage(EmailMessage emsg)
        {
            Error status;
            MAPI.TYPE type;
            IUnknown prop;
            ENTRYID entid = null;
            Tags[] proptags;
            IMsgStore store;
            ENTRYID entidFolder = null;

            string to = emsg.To;
            string from = "";
            // MAPI.Initialize must precede LogonEx, and the MAPI.Uninitialize at the end closes
            // this pair. The statuses of these setup calls are not checked before moving on.
            status = MAPI.Initialize(null);

            IMAPIFolder folder;
            IAddrBook abook;
            SPropProblem[] problems;
            IMAPISession session;
            // Requests a new extended session on the default profile, with no parent window
            // handle.
            status = MAPI.LogonEx(IntPtr.Zero, null, null, MAPI.FLAGS.EXTENDED | MAPI.FLAGS.NEW_SESSION | MAPI.FLAGS.USE_DEFAULT, out session);

            IMAPITable stores;
            status = session.GetMsgStoresTable(IMAPISession.FLAGS.None, out stores);
            proptags = new Tags[2];
            proptags[0] = Tags.PR_ENTRYID;
            proptags[1] = Tags.PR_DEFAULT_STORE;
            // Only two columns are requested, so each row holds the store's entry ID at column 0
            // and the default-store flag at column 1, matching how the loop below reads them.
            stores.SetColumns(proptags, IMAPITable.FLAGS.None);
            MapiTypes.Value[,] rows;
            // Up to 50 stores are read in this one call; a default store beyond the first 50 rows
            // would not be seen.
            status = stores.QueryRows(50, IMAPITable.FLAGS.None, out rows);
            stores.Dispose();
            // The first row whose default flag is true supplies the store entry ID. If no row is
            // true, entid stays null when it reaches OpenEntry.
            for (int x = 0; x <= rows.GetUpperBound(0); x++)
            {
                bool b = ((MapiTypes.MapiBoolean)rows[x, 1]).Value;
                if (b == true)
                {
                    entid = new ENTRYID(((MapiTypes.MapiBinary)rows[x, 0]).Value);
                    break;
                }
            }

            // Opens the default store with best access; the returned object is cast to IMsgStore.
            status = session.OpenEntry(entid, Guid.Empty, IMAPISession.FLAGS.BEST_ACCESS, out type, out prop);
            store = (IMsgStore)prop;
            if (prop != null)
            {
                prop.Dispose();
            }

            proptags = new Tags[1];
            proptags[0] = Tags.PR_IPM_OUTBOX_ENTRYID;
            MapiTypes.Value[] mvals = new MapiTypes.Value[0];
            // Reads the store's outbox entry ID. With one tag requested, the loop sees a single
            // value and keeps it as entidFolder.
            status = store.GetProps(proptags, IMAPIProp.FLAGS.None, out mvals);
            for (int x = 0; x < mvals.Length; x++) //only one value anyway
            {
                entidFolder = new ENTRYID(((MapiTypes.MapiBinary)mvals[x]).Value);

            }
            // Opening the outbox entry yields the folder in which the new message is created.
            status = store.OpenEntry(entidFolder, Guid.Empty, MsgStore.FLAGS.BEST_ACCESS, out type, out prop);
            folder = (IMAPIFolder)prop;
            if (prop != null)
            {
                prop.Dispose();
            }
            //create the new message struct
            IMessage msg;
            // The message is created inside the outbox of the default store and is filled in
            // before it is saved and submitted.
            status = folder.CreateMessage(Guid.Empty, IMAPIFolder.FLAGS.None, out msg);

            //open the address book
            status = session.OpenAddressBook(IntPtr.Zero, Guid.Empty, IMAPISession.FLAGS.None, out abook);

            // Needs both the address book and the new message; all recipients are written in one
            // ModifyRecipients call inside.
            AddRecipeints(abook, msg, emsg);
            //set the subject
            mvals = new MapiTypes.Value[1];
            // The subject is set on its own with a one-value SetProps call.
            mvals[0] = new MapiTypes.MapiString(Tags.PR_SUBJECT, emsg.Subject);
            status = msg.SetProps(mvals, out problems);

            //set body type and body
            String body = emsg.Body;
            mvals = new MapiTypes.Value[1];
            // The comparison is case-insensitive through ToUpper, so Format must not be null.
            if ((emsg.Format).ToUpper() == MapiHelper.Html)
            {
                // Newlines become HTML breaks so that line breaks survive in the HTML body; for
                // example, "Hi\nBye" becomes "Hi<br>Bye". A "\r\n" pair leaves the "\r" before the
                // "<br>".
                body = body.Replace("\n", "<br>");
                mvals[0] = new MapiTypes.MapiString(Tags.PR_BODY_HTML, body);
            }
            else
            {
                mvals[0] = new MapiTypes.MapiString(Tags.PR_BODY, body);
            }
            status = msg.SetProps(mvals, out problems);


            //set Importance
            int pri = 0;
            // Priority mapping: "MEDIUM" gives 1, "HIGH" gives 2, and anything else, including
            // "LOW" or an unknown word, stays 0. These are the same values HydrateEmailMessage
            // reads back.
            if ((emsg.Priority).ToUpper() == MapiHelper.Medium)
            {
                pri = 1;
            }
            else if ((emsg.Priority).ToUpper() == MapiHelper.High)
            {
                pri = 2;
            }
            mvals = new MapiTypes.Value[2];
            // PR_DELETE_AFTER_SUBMIT set to true asks MAPI to delete the message after it is sent,
            // rather than keep a copy.
            mvals[0] = new MapiTypes.MapiBoolean(Tags.PR_DELETE_AFTER_SUBMIT, true);
            mvals[1] = new MapiTypes.MapiInt32(Tags.PR_IMPORTANCE, pri);
            status = msg.SetProps(mvals, out problems);

            //attach each existing file to the message
            IAttachment attach = null;
            // Only attachments with a non-empty Name whose combined Path and Name exist on disk
            // are added. Others are skipped without any error.
            foreach (EmailAttachment attach1 in emsg.Attachments)
            {
                if ((attach1.Name).Length > 0)
                {
                    string tempFileName = Path.Combine(attach1.Path, attach1.Name);
                    if (File.Exists(tempFileName))
                    {
                        int index;
                        msg.CreateAttach(Guid.Empty, IMessage.FLAGS.None, out index, out attach);

                        mvals = new MapiTypes.Value[7];
                        // With ATTACH_BY_REF_RESOLVE, the attachment refers to the file by its
                        // path; no file bytes are written into the attachment here.
                        mvals[(int)AttachPropertyVals.AttachMethod] = new MapiTypes.MapiInt32(Tags.PR_ATTACH_METHOD, Convert.ToInt32(WellKnownValues.PR_ATTACH_METHOD.ATTACH_BY_REF_RESOLVE));
                        mvals[(int)AttachPropertyVals.AttachPathName] = new MapiTypes.MapiString(Tags.PR_ATTACH_PATHNAME, attach1.Path);
                        // The long path name and the long file name both get the full combined
                        // path, while the short ones get the folder and the bare name. For
                        // example, Path "docs" and Name "a.txt" give "docs\a.txt" for both long
                        // properties.
                        mvals[(int)AttachPropertyVals.AttachLongPathName] = new MapiTypes.MapiString(Tags.PR_ATTACH_LONG_PATHNAME, tempFileName);
                        mvals[(int)AttachPropertyVals.AttachFileName] = new MapiTypes.MapiString(Tags.PR_ATTACH_FILENAME, attach1.Name);
                        mvals[(int)AttachPropertyVals.AttachLongFileName] = new MapiTypes.MapiString(Tags.PR_ATTACH_LONG_FILENAME, tempFileName);
                        mvals[(int)AttachPropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, attach1.Name);
                        // A rendering position of -1 marks the attachment as not placed inline in
                        // the body.
                        mvals[(int)AttachPropertyVals.RenderingPosition] = new MapiTypes.MapiInt32(Tags.PR_RENDERING_POSITION, -1);
                        status = attach.SetProps(mvals, out problems);
                        // Each attachment is saved before the next one is created. The attach
                        // variable keeps only the last one, which is disposed in the cleanup
                        // below.
                        status = attach.SaveChanges(IMAPIProp.FLAGS.None);

                    }
                }
            }

            //save changes to the new message
            status = msg.SaveChanges(IMAPIProp.FLAGS.None);

            //send the message
            status = msg.SubmitMessage(IMessage.FLAGS.None);

            // Cleanup releases the address book, attachment, message, folder and store before
            // logging off, disposing the session and calling Uninitialize.
            if (abook != null)
            {
                abook.Dispose();
            }
            if (attach != null)
            {
                attach.Dispose();
            }
            if (msg != null)
            {
                msg.Dispose();
            }
            if (folder != null)
            {
                folder.Dispose();
            }
            if (store != null)
            {
                store.Dispose();
            }
            msg = null;
            session.Logoff(IntPtr.Zero, IMAPISession.FLAGS.None);
            session.Dispose();
            MAPI.Uninitialize();
            // Status was last assigned by SubmitMessage, so the result reflects only that call.
            if (status == 0)
            {
                return true;
            }
            return false;
        }

        public string[] ResolveName(string name, IMAPISession session)
        {
            Error status; 
            // nameVals starts as one empty array, so an unsuccessful resolve returns an empty
            // array rather than null.
            string[][] nameVals = new string[1][];
            nameVals[0] = new string[] { };
            IAddrBook ab = null;
            try
            {
                // Opens an address book on the caller's session; the caller keeps ownership of the
                // session, and only the book is disposed here.
                status = session.OpenAddressBook(new IntPtr(0), Guid.Empty, IMAPISession.FLAGS.None, out ab);
                if (status != Error.OK)
                {
                    ab.Dispose();
                    return null;
                }
                ADRENTRY[] adrEntries = new ADRENTRY[1];
                // A single-value entry carrying just the display name is enough input for
                // ResolveName.
                adrEntries[0] = new ADRENTRY(1);

                adrEntries[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, name);

                // All is set to resolve the name
                status = ab.ResolveName(IntPtr.Zero, AddrBook.FLAGS.None, null, ref adrEntries);
                // On the status the existing comment marks as multiple results, the name is
                // resolved again with the DIALOG flag. That flag lets the address book ask the
                // user to pick one match.
                if ((int)status == -2147219712)//multiple results
                {
                    // The entry array is rebuilt because the previous call took it by ref and may
                    // have replaced it with resolved entries.
                    adrEntries = new ADRENTRY[1];
                    adrEntries[0] = new ADRENTRY(1);

                    adrEntries[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, name);

                    status = ab.ResolveName(IntPtr.Zero, AddrBook.FLAGS.DIALOG, null, ref adrEntries);
                }
                if (status == Error.OK)
                {
                    // Resolved entries are turned into entry IDs, then into {full name, address}
                    // pairs through the same address book.
                    nameVals = NormalizeAddressEnties(GetEntryIdsFromABEntries(adrEntries), ab);
                }
                // Only the first normalized entry is returned: element 0 is the name and element 1
                // is the address.
                return nameVals[0];
            }
            catch (Exception ex)
            {
                Console.Write(ex.Message);
                return null;
            }
            finally
            {
                // Runs on every path, including the early return and the catch, so the book is
                // released once here.
                if (ab != null)
                    ab.Dispose();
            }
        }
        /// <summary>
        /// Builds one recipient entry for To, and for Cc and Bcc when they are non-empty; each
        /// string is treated as a single name. Each entry is resolved as an EX address. On the
        /// not-found status, a one-off SMTP entry ID is created and the entry is rebuilt with five
        /// values. Cc and Bcc must not be null, because their Length is read.
        /// </summary>
        private void AddRecipeints(IAddrBook ab, IMessage msg, EmailMessage emsg)
        {
            Error status;
            string to = emsg.To;
            ADRENTRY[] adrEntries = new ADRENTRY[1];
            // Four values fill the first four PropertyVals slots.
            adrEntries[0] = new ADRENTRY(4);

            adrEntries[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, to);
            adrEntries[0].PropVals[(int)PropertyVals.AddrType] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, Ex);
            adrEntries[0].PropVals[(int)PropertyVals.EmailAddress] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, to);
            // Recipient type 1 marks the To entry; Cc below uses 2 and Bcc uses 3.
            adrEntries[0].PropVals[(int)PropertyVals.RecipientType] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, 1);


            //try and resolve the name
            status = ab.ResolveName(IntPtr.Zero, AddrBook.FLAGS.None, null, ref adrEntries);

            //if it was not found then add it as a one-off SMTP recipient
            if ((int)status == -2147221233)
            {
                ENTRYID eid;
                // Display name and address are both the raw To string, with type SMTP. The created
                // ID's bytes, eid.ab, go into the rebuilt entry.
                status = ab.CreateOneOff(to, Smtp, to, AddrBook.FLAGS.None, out eid);
                // Five slots are needed: the extra slot at index NumRecipProps carries PR_ENTRYID,
                // so ModifyRecipients with UseEntryIDs can address this recipient.
                adrEntries[0] = new ADRENTRY(5);

                adrEntries[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, to);
                adrEntries[0].PropVals[(int)PropertyVals.AddrType] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, Smtp);
                adrEntries[0].PropVals[(int)PropertyVals.EmailAddress] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, to);
                adrEntries[0].PropVals[(int)PropertyVals.RecipientType] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, 1);
                adrEntries[0].PropVals[(int)PropertyVals.NumRecipProps] = new MapiTypes.MapiBinary(Tags.PR_ENTRYID, eid.ab);
            }
            // The entries are collected here and ModifyRecipients is called once at the end, with
            // the whole list.
            List<ADRENTRY> allEntries = new List<ADRENTRY>(adrEntries);

            string cc = emsg.Cc;

            // An empty Cc adds no entry; otherwise the same resolve-or-one-off steps run with
            // recipient type 2.
            if (cc.Length > 0)
            {
                adrEntries = new ADRENTRY[1];
                adrEntries[0] = new ADRENTRY(4);

                adrEntries[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, cc);
                adrEntries[0].PropVals[(int)PropertyVals.AddrType] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, Ex);
                adrEntries[0].PropVals[(int)PropertyVals.EmailAddress] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, cc);
                adrEntries[0].PropVals[(int)PropertyVals.RecipientType] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, 2);

                status = ab.ResolveName(IntPtr.Zero, AddrBook.FLAGS.None, null, ref adrEntries);

                if ((int)status == -2147221233)
                {
                    ENTRYID eid;
                    status = ab.CreateOneOff(cc, Smtp, cc, AddrBook.FLAGS.None, out eid);
                    adrEntries[0] = new ADRENTRY(5);

                    adrEntries[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, cc);
                    adrEntries[0].PropVals[(int)PropertyVals.AddrType] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, Smtp);
                    adrEntries[0].PropVals[(int)PropertyVals.EmailAddress] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, cc);
                    adrEntries[0].PropVals[(int)PropertyVals.RecipientType] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, 2);
                    adrEntries[0].PropVals[(int)PropertyVals.NumRecipProps] = new MapiTypes.MapiBinary(Tags.PR_ENTRYID, eid.ab);
                }
                // Appending after the To entries keeps the final order To, Cc, Bcc.
                allEntries.AddRange(adrEntries);
            }

            string bcc = emsg.Bcc;

            if (bcc.Length > 0)
            {
                // A separate array is used for Bcc, and the same steps run with recipient type 3.
                ADRENTRY[] adrEntries1 = new ADRENTRY[1];
                adrEntries1[0] = new ADRENTRY(4);

                adrEntries1[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, bcc);
                adrEntries1[0].PropVals[(int)PropertyVals.AddrType] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, Ex);
                adrEntries1[0].PropVals[(int)PropertyVals.EmailAddress] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, bcc);
                adrEntries1[0].PropVals[(int)PropertyVals.RecipientType] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, 3);


                status = ab.ResolveName(IntPtr.Zero, AddrBook.FLAGS.None, null, ref adrEntries1);

                if ((int)status == -2147221233)
                {
                    ENTRYID eid1;
                    status = ab.CreateOneOff(bcc, Smtp, bcc, AddrBook.FLAGS.None, out eid1);
                    adrEntries1[0] = new ADRENTRY(5);

                    adrEntries1[0].PropVals[(int)PropertyVals.DisplayName] = new MapiTypes.MapiString(Tags.PR_DISPLAY_NAME, bcc);
                    adrEntries1[0].PropVals[(int)PropertyVals.AddrType] = new MapiTypes.MapiString(Tags.PR_ADDRTYPE, Smtp);
                    adrEntries1[0].PropVals[(int)PropertyVals.EmailAddress] = new MapiTypes.MapiString(Tags.PR_EMAIL_ADDRESS, bcc);
                    adrEntries1[0].PropVals[(int)PropertyVals.RecipientType] = new MapiTypes.MapiInt32(Tags.PR_RECIPIENT_TYPE, 3);
                    adrEntries1[0].PropVals[(int)PropertyVals.NumRecipProps] = new MapiTypes.MapiBinary(Tags.PR_ENTRYID, eid1.ab);
                }
                allEntries.AddRange(adrEntries1);
            }
            // All collected entries are passed in one call; the UseEntryIDs flag relies on each
            // entry carrying an entry ID.
            status = msg.ModifyRecipients(IMessage.FLAGS.UseEntryIDs, allEntries.ToArray());
        }
        /// <summary>
        /// For each non-null entry ID, opens the address-book object and, only for mail users,
        /// reads names and addresses into a {name, address} pair. Entries without an address
        /// containing "@" are dropped, so the result can be shorter than eids and its indexes need
        /// not line up. Exceptions end the loop, and the pairs gathered so far are returned.
        /// </summary>
        private string[][] NormalizeAddressEnties(ENTRYID[] eids, IAddrBook ab)
        {
            Error status;
            IUnknown obj = null;
            IMailUser mailuser = null;
            ArrayList nameVals = new ArrayList();
            try
            {
                for (int i = 0; i < eids.Length; i++)
                {
                    if (eids[i] != null)
                    {
                        ENTRYID eid = eids[i];

                        string[] name = new string[2];
                        MAPI.TYPE type;
                        status = ab.OpenEntry(eid, Guid.Empty, AddrBook.FLAGS.BEST_ACCESS, out type, out obj);
                        // Objects of any other type, such as distribution lists, are skipped,
                        // leaving name[1] null so that nothing is added.
                        if (status == Error.OK && obj != null && type == MAPI.TYPE.MAPI_MAILUSER)
                        {
                            mailuser = (IMailUser)obj;

                            // The order matters. The given name comes before the surname, so the
                            // surname is appended after it. The SMTP address comes before the
                            // email address, so an SMTP value with "@" wins.
                            Tags[] proptags = new Tags[4];
                            proptags[0] = Tags.PR_GIVEN_NAME;
                            proptags[1] = Tags.PR_SURNAME;
                            proptags[2] = Tags.PR_SMTP_ADDRESS;
                            proptags[3] = Tags.PR_EMAIL_ADDRESS;

                            MapiTypes.Value[] mvals = new MapiTypes.Value[0];
                            status = mailuser.GetProps(proptags, IMAPIProp.FLAGS.None, out mvals);

                            if (mvals.Length > 0)
                            {
                                for (int j = 0; j < mvals.Length; j++)
                                {
                                    Tags proptag = Tags.PR_NULL;
                                    String val = "";
                                    // Values may arrive as MapiString or MapiUnicode. Any other
                                    // type leaves proptag as PR_NULL and the value is ignored.
                                    if (mvals[j].GetType() == typeof(MapiTypes.MapiString))
                                    {
                                        proptag = ((MapiTypes.MapiString)mvals[j]).PropTag;
                                        val = ((MapiTypes.MapiString)mvals[j]).Value;
                                    }
                                    if (mvals[j].GetType() == typeof(MapiTypes.MapiUnicode))
                                    {
                                        proptag = ((MapiTypes.MapiUnicode)mvals[j]).PropTag;
                                        val = ((MapiTypes.MapiUnicode)mvals[j]).Value;
                                    }

                                    if (proptag != Tags.PR_NULL && val.Length > 0)
                                    {
                                        switch (proptag)
                                        {
                                            case Tags.PR_EMAIL_ADDRESS:
                                            case Tags.PR_EMAIL_ADDRESS_W:
                                            case Tags.PR_SMTP_ADDRESS:
                                            case Tags.PR_SMTP_ADDRESS_W:
                                                {
                                                    // Only the first value containing "@" is kept as the
                                                    // address.
                                                    if (val.IndexOf("@") != -1 && name[1] == null)
                                                    {
                                                        name[1] = val;
                                                    }
                                                    break;
                                                }
                                            case Tags.PR_SURNAME:
                                            case Tags.PR_SURNAME_W:
                                                {
                                                    // Example: given name "Ann" first makes name[0] "Ann
                                                    // " (null concatenates as empty), and surname "Lee"
                                                    // then makes it "Ann Lee". A surname alone gives
                                                    // "Lee".
                                                    name[0] = name[0] + val;
                                                    break;
                                                }
                                            case Tags.PR_GIVEN_NAME:
                                            case Tags.PR_GIVEN_NAME_W:
                                                {
                                                    name[0] = val + " " + name[0];
                                                    break;
                                                }

                                        }
                                    }
                                }
                            }
                            mailuser.Dispose();
                            mailuser = null;
                        }
                        // Pairs without an address are not added.
                        if (name[1] != null && name[1].Length > 0)
                        {
                            nameVals.Add(name);
                        }
                        // obj is nulled after disposal so the cleanup below does not release it
                        // again.
                        obj.Dispose();
                        obj = null;
                    }
                }
            }
            catch //with this we don't care if some exceptions are thrown as we are just getting a best effort.
            {
            }
            // Releases whatever was still open when an exception interrupted the loop.
            if (obj != null)
            {
                obj.Dispose();
            }
            if (mailuser != null)
            {
                mailuser.Dispose();
            }
            // Converts the ArrayList of string pairs into a string[][].
            return (string[][])nameVals.ToArray(typeof(string[]));
        }
        /// <summary>
        /// Returns one slot per ADRENTRY at the same index, holding that entry's first PR_ENTRYID
        /// value, or null where the entry has none.
        /// </summary>
        private ENTRYID[] GetEntryIdsFromABEntries(ADRENTRY[] abe)
        {
            ENTRYID[] eids = new ENTRYID[abe.Length];

            for (int i = 0; i < abe.Length; i++)
            {
                ADRENTRY entry = abe[i];
                byte[] entryid = null;
                for (int j = 0; j < entry.PropVals.Length; j++)
                {
                    if (entry.PropVals[j].PropTag == Tags.PR_ENTRYID)
                    {
                        entryid = ((MapiTypes.MapiBinary)entry.PropVals[j]).Value;
                        break;
                    }
                }
                if (entryid != null)
                {
                    eids[i] = new ENTRYID(entryid);
                }
                else
                {
                    eids[i] = null;
                }
            }
            return eids;
        }
        #endregion
        #region Populate response
        /// <summary>
        /// Converts a message object to a local EmailMessage object.
        /// </summary>
        /// <param name="msg">The IMessage object.</param>
        /// <param name="session">The MAPI session.</param>
        /// <returns></returns>
        private EmailMessage HydrateEmailMessage(IMessage msg, IMAPISession session)
        {
            Error status;

            // Builds the result from a fixed property read, two name resolutions, and the
            // message's attachment table.
            EmailMessage responseEmail = new EmailMessage();

            //get all the message props
            Tags[] proptags = new Tags[10];
            // Tag order here must match MessagePropertyVals, because the values are read back by
            // those indexes.
            proptags[0] = Tags.PR_SENDER_NAME;
            proptags[1] = Tags.PR_RECEIVED_BY_NAME;
            proptags[2] = Tags.PR_BODY_HTML;
            proptags[3] = Tags.PR_BODY;
            proptags[4] = Tags.PR_SUBJECT;
            proptags[5] = Tags.PR_IMPORTANCE;
            proptags[6] = Tags.PR_DISPLAY_CC;
            proptags[7] = Tags.PR_DISPLAY_BCC;
            proptags[8] = Tags.PR_SENT_REPRESENTING_EMAIL_ADDRESS;
            proptags[9] = Tags.PR_RCVD_REPRESENTING_EMAIL_ADDRESS;
            MapiTypes.Value[] mvals = new MapiTypes.Value[0];

            status = msg.GetProps(proptags, IMAPIProp.FLAGS.None, out mvals);

            String sender = string.Empty;
            String receiver = string.Empty;

            //resolve display name to email address
            String[] names = ResolveName(mvals[(int)MessagePropertyVals.ReceivedByName].ToString(), session);
            // Each ResolveName call opens its own address book on the session. Element 1 of a
            // returned pair is the address.
            String[] name = ResolveName(mvals[(int)MessagePropertyVals.SenderName].ToString(), session);
            if (name != null && name.Length >= 2)
            {
                sender = name[1].ToString();
            }
            if (names != null && names.Length >= 2)
            {
                receiver = names[1].ToString();
            }
            // A resolved address is preferred; otherwise the string form of the representing
            // email-address property is used.
            responseEmail.To = receiver.Length > 0 ? receiver : mvals[(int)MessagePropertyVals.RcvdRepEmailAddr].ToString();
            responseEmail.From = sender.Length > 0 ? sender : mvals[(int)MessagePropertyVals.SentRepEmailAddr].ToString();

            //check the body format.
            if (mvals[(int)MessagePropertyVals.BodyHtml] is MapiTypes.MapiString)
            {
                // The HTML body is preferred when PR_BODY_HTML came back as a MapiString;
                // otherwise the plain body is used. If neither came back, Body and Format keep
                // their defaults.
                responseEmail.Body = mvals[(int)MessagePropertyVals.BodyHtml].ToString();
                responseEmail.Format = Html;
            }
            else if (mvals[(int)MessagePropertyVals.Body] is MapiTypes.MapiString)
            {
                responseEmail.Body = mvals[(int)MessagePropertyVals.Body].ToString();
                responseEmail.Format = Text;
            }
            responseEmail.Subject = mvals[(int)MessagePropertyVals.Subject].ToString();

            // Low is the default. Importance "1" maps to Medium and "2" maps to High, compared as
            // strings through ToString, which mirrors the 0, 1 and 2 set when sending.
            responseEmail.Priority = Low;
            if (mvals[(int)MessagePropertyVals.Importance].ToString() == "1")
            {
                responseEmail.Priority = Medium;
            }
            if (mvals[(int)MessagePropertyVals.Importance].ToString() == "2")
            {
                responseEmail.Priority = High;
            }
            responseEmail.Cc = mvals[(int)MessagePropertyVals.DisplayCc].ToString();
            responseEmail.Bcc = mvals[(int)MessagePropertyVals.DisplayBcc].ToString();

            #region read attachments
            IMAPITable attachtable;
            status = msg.GetAttachmentTable(IMessage.FLAGS.None, out attachtable);
            IAttachment attach = null;
            proptags = new Tags[1];
            proptags[0] = Tags.PR_ATTACH_NUM;
            // Only PR_ATTACH_NUM is requested, so each row holds the attachment number at column
            // 0.
            attachtable.SetColumns(proptags, IMAPITable.FLAGS.None);
            int count;
            status = attachtable.GetRowCount(out count);
            MapiTypes.Value[,] rows;
            // All rows are fetched in one call, sized by GetRowCount.
            attachtable.QueryRows(count, IMAPITable.FLAGS.None, out rows);
            if (rows != null)
            {
                // With a single column, rows.Length equals the number of rows.
                for (int x = 0; x < rows.Length; x++)
                {
                    try
                    {
                        // A failure while reading the number or opening the attachment is
                        // swallowed, and the status and attach checks below decide whether the
                        // attachment is processed.
                        int num = ((MapiTypes.MapiInt32)rows[x, 0]).Value;
                        status = msg.OpenAttach((uint)num, Guid.Empty, IMessage.FLAGS.BEST_ACCESS, out attach);
                    }
                    catch
                    {
                    }
                    if (status == Error.OK && attach != null)
                    {

                        proptags = new Tags[2];
                        proptags[0] = Tags.PR_DISPLAY_NAME;
                        proptags[1] = Tags.PR_ATTACH_SIZE;
                        // Reads the display name into index 0 and the size into index 1, reusing
                        // mvals.
                        status = attach.GetProps(proptags, IMAPIProp.FLAGS.None, out mvals);

                        IStream stream = null;
                        IUnknown iunknown = null;

                        #region process attached files
                        // The bytes are read through a stream on PR_ATTACH_DATA_BIN. An attachment
                        // that yields no stream is skipped.
                        status = attach.OpenProperty(Tags.PR_ATTACH_DATA_BIN, IStream.IID, 0, IMAPIProp.FLAGS.None, out iunknown);
                        stream = (IStream)iunknown;
                        if (stream != null)
                        {
                            // The buffer is sized by PR_ATTACH_SIZE and filled by one Read call,
                            // then trimmed to the bytes actually read. For example, a size of 2048
                            // with 1500 bytes read gives a 1500-byte array.
                            uint size = (uint)((MapiTypes.MapiInt32)mvals[1]).Value;
                            int read = 0;
                            byte[] buffer = new byte[size];
                            stream.Read(buffer, size, out read);
                            byte[] bufferToRead = new byte[read];
                            Array.Copy(buffer, bufferToRead, read);
                            // The attachment keeps its display name, an empty path and the copied
                            // bytes.
                            EmailAttachment eAttachment = new EmailAttachment(mvals[0].ToString(), "", bufferToRead);
                            responseEmail.Attachments.Add(eAttachment);
                        }
                        if (stream != null)
                        {
                            stream.Dispose();
                        }
                        if (iunknown != null)
                            iunknown.Dispose();
                        #endregion

                        // Each opened attachment is disposed and nulled before the next row.
                        if (attach != null)
                            attach.Dispose();
                        attach = null;
                    }
                }
            }
            // The attachment table is released once, after all rows are processed.
            if (attachtable != null)
                attachtable.Dispose();
            #endregion
            return responseEmail;
        }
        #endregion
    }
}
