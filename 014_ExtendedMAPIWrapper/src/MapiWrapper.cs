/*
 * Wraps an Extended MAPI session for address lookup, reading a personal-folders file and sending
 * mail. Setting MapiConnected to true initializes MAPI and logs on to the default profile, storing
 * the session that the other methods share; reading it reports whether that logon succeeded.
 * ResolveName and GetMapiRecipients fill address-book entries, turn them into entry ids with
 * GetEntryIdsFromABEntries, then NormalizeAddressEnties reopens each id to build name and email
 * pairs. OpenMessageStoreFromFile builds a throwaway profile around a file and lists messages from
 * one folder. Connect first; SetParent is only needed for logon error dialogs.
 */
using System;
using System.Collections;
using MAPI33;
using System.Windows.Forms;

namespace ExtendedMAPIWrapper
{
    /// <summary>
    /// A wrapper to make Common MAPI features easier.
    /// </summary>
    [System.Runtime.InteropServices.ProgId("MapiWrapperWrapper.MapiWrapper")]
    public class MapiWrapper
    {
        //Settings for a MAPI object
        private const MAPI.FLAGS MAPI_FLAGS_USEDEFAULT = MAPI.FLAGS.USE_DEFAULT;
        //Address dialog settings
        private const uint DIALOG_MODAL = 0x00000001;
        /// <summary>
        /// ORed with DIALOG_MODAL into ADRPARM.Flags in GetMapiRecipients, giving 0x01 | 0x20 =
        /// 0x21.
        /// </summary>
        private const uint AB_RESOLVE = 0x00000020;
        /// <summary>
        /// Default-profile session shared by the address-book methods and MyProfile; set by the
        /// MapiConnected setter and set back to null after a completed logoff.
        /// </summary>
        private IMAPISession session;
        /// <summary>
        /// True only after LogonEx returned SUCCESS; cleared on any logon exception and every time
        /// MapiConnected is set to false.
        /// </summary>
        private bool CanQuery = false;
        /// <summary>
        /// Owner window for the logon error box; while it is null, logon exceptions produce no
        /// message at all.
        /// </summary>
        private Form Parent;

        /// <summary>
        /// Sets the parent of this component
        /// </summary>
        /// <param name="_Parent">Parent Form</param>
        public void SetParent(Form _Parent)
        {
            Parent = _Parent;
        }

        public MapiWrapper()
        {

        }

        /// <summary>
        /// MAPI Connected or Not
        /// </summary>
        public bool MapiConnected
        {
            get
            {
                // Both checks are needed: a session object handed back by a failed LogonEx still
                // counts as disconnected because CanQuery stayed false.
                return this.CanQuery && session != null;
            }
            set
            {
                if (value)
                {
                    // Setting true while any session exists does nothing, so a session left by a
                    // failed logon blocks a new attempt until the property is set to false, which
                    // disposes it.
                    if (session == null)
                    {
                        try
                        {
                            // The Initialize result is overwritten on the next line, so only the
                            // LogonEx result decides CanQuery.
                            Error error = MAPI.Initialize(null);
                            // Logs on with the default profile, allowing a logon dialog if one is
                            // needed, in extended mode and without starting the mail spooler.
                            error = MAPI.LogonEx(IntPtr.Zero, null, null, MAPI.FLAGS.LOGON_UI | MAPI.FLAGS.EXTENDED | MAPI.FLAGS.USE_DEFAULT | MAPI.FLAGS.NO_MAIL, out session);
                            CanQuery = error == Error.SUCCESS;
                        }
                        catch (Exception ex)
                        {
                            CanQuery = false;
                            if (Parent != null)
                                MessageBox.Show(Parent, "Error opening the MAPI connection: " + ex.Message, "Error",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                }
                else
                {
                    if (session != null)
                    {
                        try
                        {
                            // Logoff, dispose and Uninitialize run in that order before the field
                            // is cleared; if any of them throws, the error is swallowed and
                            // session keeps its old value.
                            session.Logoff(IntPtr.Zero, 0);
                            session.Dispose();

                            MAPI.Uninitialize();
                            session = null;
                        }
                        catch
                        {
                        }
                    }

                    // Runs even when the logoff above threw, so MapiConnected reads false
                    // afterwards in every case.
                    CanQuery = false;
                }
            }
        }

        public void Test()
        {
            MessageBox.Show("This has worked!");
        }

        /// <summary>
        /// This function takes a text string and attempts to multivalue resolve it with the address
        /// books available by MAPI
        /// </summary>
        /// <param name="_Name">Key Name to resolve, on exchange could be a first name or a full name, SMTP isn't supported</param>
        /// <param name="_Handle">Outlook Handle (Use the WindowProc reader, this is why it's needed</param>
        /// <returns>Null on error, otherwise the first resolved entry in the form fullname,email</returns>
        public string[] ResolveName(string _Name, IntPtr _Handle)
        {
            IAddrBook abook = null;
            // Starts as one empty array, so a resolve that finishes without SUCCESS returns an
            // empty array instead of null.
            string[][] entries = new string[1][] {new string[0]};

            // Null is returned both when disconnected and when any step throws.
            if (!MapiConnected)
                return null;

            try
            {
                Error hr = session.OpenAddressBook(IntPtr.Zero, Guid.Empty, 0, out abook);
                if (hr != Error.SUCCESS)
                {
                    abook.Dispose();
                    return null;
                }

                ADRENTRY[] results = new ADRENTRY[1];
                // One entry with two property slots: the display name used as the search key and
                // an empty email placeholder for the address book to fill.
                results[0] = new ADRENTRY(2);

                results[0].PropVals[0] = new MapiTypes.MapiString(Tags.DisplayName, _Name);
                results[0].PropVals[1] = new MapiTypes.MapiString(Tags.EmailAddress, "");

                // Results are passed by ref and replaced in place with the resolved properties,
                // including the entry id read later.
                hr = abook.ResolveName(_Handle, 0, null, ref results); //These results now contain filled in PropVals structures

                // When the name matches several recipients, the lookup is repeated with only the
                // display name and the DIALOG flag, so the user chooses in a dialog owned by
                // _Handle.
                if (hr == Error.AMBIGUOUS_RECIP)
                {
                    results = new ADRENTRY[1];
                    results[0] = new ADRENTRY(1);
                    results[0].PropVals[0] = new MapiTypes.MapiString(Tags.DisplayName, _Name);
                    hr = abook.ResolveName(_Handle, __MAPI33__INTERNALS__.AddrBook.FLAGS.DIALOG, null, ref results);
                }

                // Only a successful resolve replaces the empty default; results become entry ids,
                // then name and email pairs.
                if (hr == Error.SUCCESS)
                    entries = NormalizeAddressEnties(GetEntryIdsFromABEntries(results));

                abook.Dispose();
                // entries[0] is the first pair, for example { "A B", address }; if normalization
                // kept no entry, indexing the empty array throws and the catch returns null.
                return entries[0];
            }
            catch (Exception ex)
            {
                if (abook != null)
                    abook.Dispose();
                return null;
            }
        }

        /// <summary>
        /// Returns every chosen recipient as "name,email;" pairs, an empty string when
        /// disconnected, and null if any step throws; Handle becomes the owner window of the
        /// address dialog.
        /// </summary>
        public string GetMapiRecipients(int Handle)
        {
            //
            // Store Outlook window handle
            //
            IntPtr outlookWindowHandle = new IntPtr(Handle);
            IAddrBook abook = null;
            string[][] entries = null;

            if (!MapiConnected)
                return string.Empty;

            try
            {
                session.OpenAddressBook(IntPtr.Zero, Guid.Empty, 0, out abook);
                // Empty list so the dialog opens with no recipients selected; Address hands the
                // chosen entries back by ref.
                ADRENTRY[] results = new ADRENTRY[0];
                //
                // Set Dialog-Strings
                //
                ADRPARM parms = new ADRPARM();
                parms.Caption = "Choose your recipient(s)...";
                parms.Flags = DIALOG_MODAL | AB_RESOLVE;
                // One destination well titled "TO:", matched by the single DESTCOMPS slot and
                // single title.
                parms.DestFields = 1;
                parms.DestWellsTitle = "Add following recipients:";
                parms.DestComps = new ADRPARM.DESTCOMPS[1];
                parms.DestTitles = new string[] { "TO:" };
                //
                // Show GAL
                //
                abook.Address(outlookWindowHandle, ref parms, ref results);
                //
                // Get EIDs and GAL and normalize that stuff
                //
                entries = NormalizeAddressEnties(GetEntryIdsFromABEntries(results));
                //
                // Release Object and return normalized email address
                //
                abook.Dispose();
                string strReturn = string.Empty;
                // Two entries give "n1,e1;n2,e2;", with a trailing semicolon; a null name formats
                // as empty text.
                for (int i = 0; i < entries.Length; i++)
                    strReturn += string.Format("{0},{1};", entries[i][0], entries[i][1]);
                return strReturn;
            }
            catch
            {
                if (abook != null)
                    abook.Dispose();
                return null;
            }

        }

        /// <summary>
        /// Returns an array parallel to the input: slot i holds the entry id of entry i, or null
        /// when that entry has no property with the fixed tag below.
        /// </summary>
        private ENTRYID[] GetEntryIdsFromABEntries(ADRENTRY[] abe)
        {
            ENTRYID[] entries = new ENTRYID[abe.Length];
            for (int i = 0; i < abe.Length; i++)
            {
                ADRENTRY c = abe[i];
                byte[] entryBytes = null;
                for (int j = 0; j < c.PropVals.Length; j++)
                {
                    // Compares the raw tag value; the first matching property is taken and its
                    // value is read as binary data.
                    if ((uint)c.PropVals[j].PropTag == 0x0FFF0102)
                    {
                        entryBytes = ((MapiTypes.MapiBinary)c.PropVals[j]).Value;
                        break;
                    }
                }

                if (entryBytes != null)
                    entries[i] = new ENTRYID(entryBytes);
                else
                    entries[i] = null;
            }
            return entries;
        }

        /// <summary>
        /// Opens its own address book and, for each non-null id, keeps only mail users that yield
        /// an address containing "@". It returns null when disconnected, an empty array when the
        /// book cannot be opened, and otherwise the pairs collected so far; an exception ends the
        /// loop silently.
        /// </summary>
        private string[][] NormalizeAddressEnties(ENTRYID[] eids)
        {
            Error hr;
            IAddrBook abook = null;
            IUnknown MapiObject = null;
            IMailUser pMailUser = null;
            ArrayList entries = new ArrayList();

            if (!MapiConnected)
                return null;

            try
            {
                hr = session.OpenAddressBook(IntPtr.Zero, Guid.Empty, 0, out abook);
                if (hr != Error.SUCCESS)
                {
                    abook.Dispose();
                    return new string[0][];
                }

                for (int i = 0; i < eids.Length; i++)
                {
                    if (eids[i] != null)
                    {
                        ENTRYID eid = eids[i];
                        string[] resolved = new string[2];
                        MAPI.TYPE objectType;
                        hr = abook.OpenEntry(eid, Guid.Empty, __MAPI33__INTERNALS__.AddrBook.FLAGS.BEST_ACCESS, out objectType, out MapiObject);

                        // Any other object type leaves resolved empty, so the check further down
                        // drops it.
                        if (hr == Error.SUCCESS && MapiObject != null && objectType == MAPI.TYPE.MAILUSER)
                        {
                            pMailUser = (IMailUser)MapiObject;

                            //
                            // Extended properties of an open contact which we might want
                            //
                            Tags[] propTags = {
												  Tags.GivenName,			// First Name
												  Tags.SurName,				// Surname
												  Tags.SmtpAddress,			// SMTP Address
												  Tags.EmailAddress			// Email Address
											  };

                            MapiTypes.Value[] extProps = new MapiTypes.Value[0];
                            hr = pMailUser.GetProps(
                                                propTags,						// Props to return
                                                0,								// No flags
                                                out extProps);                    // Returned props

                            // Only MapiString and MapiUnicode values are read; any other value
                            // type leaves t as Tags.Null and is skipped.
                            if (extProps.Length > 0)
                            {
                                for (int j = 0; j < extProps.Length; j++)
                                {
                                    Tags t = Tags.Null;
                                    string val = "";

                                    if (extProps[j].GetType() == typeof(MapiTypes.MapiString))
                                    {
                                        t = ((MapiTypes.MapiString)extProps[j]).PropTag;
                                        val = ((MapiTypes.MapiString)extProps[j]).Value;
                                    }
                                    if (extProps[j].GetType() == typeof(MapiTypes.MapiUnicode))
                                    {
                                        t = ((MapiTypes.MapiUnicode)extProps[j]).PropTag;
                                        val = ((MapiTypes.MapiUnicode)extProps[j]).Value;
                                    }

                                    if (t != Tags.Null && val.Length > 0)
                                    {
                                        switch (t)
                                        {
                                            // Surname is appended and given name prepended with a
                                            // space, so either order gives the same name: given
                                            // "A" then surname "B" gives "A " then "A B"; a
                                            // missing surname leaves "A ".
                                            case Tags.SurName:
                                            case Tags.ANSI_SurName:
                                                resolved[0] = resolved[0] + val;
                                                break;
                                            case Tags.GivenName:
                                            case Tags.ANSI_GivenName:
                                                resolved[0] = val + " " + resolved[0];
                                                break;
                                            case Tags.EmailAddress:
                                            case Tags.ANSI_EmailAddress:
                                            case Tags.SmtpAddress:
                                            case Tags.ANSI_SmtpAddress:
                                                // The first value containing "@" wins; with the tags
                                                // requested in this order, the SMTP address is
                                                // preferred, and an address without "@" is never
                                                // used.
                                                if (val.IndexOf("@") != -1 && resolved[1] == null)
                                                    resolved[1] = val;
                                                break;
                                        }
                                    }
                                }
                            }

                            pMailUser.Dispose();
                            pMailUser = null;
                        }

                        // Entries without a usable email are dropped, while an email with no name
                        // is kept with a null name.
                        if (resolved[1] != null && resolved[1].Length > 0)
                            entries.Add(resolved);

                        if (MapiObject != null) MapiObject.Dispose();
                        MapiObject = null;
                    }
                }
            }
            catch
            {
            }

            // Runs after the catch as well, so handles still open when an exception stopped the
            // loop are released.
            if (abook != null) abook.Dispose();
            if (MapiObject != null) MapiObject.Dispose();
            if (pMailUser != null) pMailUser.Dispose();

            return (string[][])entries.ToArray(typeof(string[]));
        }

        /// <summary>
        /// Requires a connected session and throws otherwise. It creates a temporary profile with a
        /// personal-folders service pointed at _Filename, logs on to it, finds a top-level folder
        /// by name and returns the sender and subject of up to 50 of its messages, one per line.
        /// </summary>
        public string OpenMessageStoreFromFile(IntPtr _Handle, string _Filename)
        {
            if (!MapiConnected)
                throw new Exception("Error: MAPI not connected!");

            Error error;
            // Fixed profile name; it is deleted when the method finishes, whether the run
            // succeeds or throws part way through.
            string sProfileName = "TemporaryProfileToAccessPstFile";

            IProfAdmin profAdmin;
            error = MAPI.AdminProfiles(0, out profAdmin);
            if (error != Error.SUCCESS)
                throw new Exception("Error: " + error);

            error = profAdmin.CreateProfile(sProfileName, null, _Handle, 0);
            if (error != Error.SUCCESS)
                throw new Exception("Error: " + error);

            IMAPISession pstSession = null;
            try
            {
                IMsgServiceAdmin msgAdmin;
                error = profAdmin.AdminServices(sProfileName, null, _Handle, 0, out msgAdmin);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                // Adds the personal-folders message service to the temporary profile, allowing its
                // own UI on _Handle.
                error = msgAdmin.CreateMsgService("MSPST MS", sProfileName, _Handle, __MAPI33__INTERNALS__.MsgServiceAdmin.FLAGS.UI_ALLOWED);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);
                IMAPITable iMAPITableMessageStore;
                error = msgAdmin.GetMsgServiceTable(0, out iMAPITableMessageStore);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                Tags[] tags = { Tags.ServiceUID, Tags.DisplayName };
                MapiTypes.Value[,] values;

                iMAPITableMessageStore.SetColumns(tags, 0);
                // One row is read from the new profile's service table, and its ServiceUID column
                // is taken as the service just added.
                error = iMAPITableMessageStore.QueryRows(1, 0, out values);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);
                iMAPITableMessageStore.Dispose();

                Guid MessageServiceProviderUID = new Guid(((MapiTypes.MapiBinary)values[0, 0]).Value);

                MapiTypes.Value[] theStuff = new MapiTypes.Value[1];
                // PstPath is the only setting passed, which points the service at the given file.
                theStuff[0] = new MapiTypes.MapiString(Tags.PstPath, _Filename);
                MAPI.TYPE t;

                msgAdmin.ConfigureMsgService(MessageServiceProviderUID, _Handle, __MAPI33__INTERNALS__.MsgServiceAdmin.FLAGS.UI_ALLOWED, theStuff);
                msgAdmin.Dispose();

                // A second, separate session on the temporary profile; the shared session field is
                // not touched.
                error = MAPI.LogonEx(_Handle, sProfileName, null, MAPI.FLAGS.EXTENDED | MAPI.FLAGS.NO_MAIL, out pstSession);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                error = pstSession.GetMsgStoresTable(0, out iMAPITableMessageStore);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                Tags[] tags2 = { Tags.EntryId, Tags.DisplayName };

                tags = tags2;

                iMAPITableMessageStore.SetColumns(tags, 0);
                // The first store row in the temporary profile's store table is taken as the archive
                // file's store.
                error = iMAPITableMessageStore.QueryRows(1, 0, out values);

                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                iMAPITableMessageStore.Dispose();

                ENTRYID entry = null;
                // Each column is type-checked before use, and a missing entry id or empty display
                // name ends the run with an exception.
                if (values[0, 0].GetType() == typeof(MapiTypes.MapiBinary))
                    entry = new ENTRYID(((MapiTypes.MapiBinary)values[0, 0]).Value);

                string name = "";
                if (values[0, 1].GetType() == typeof(MapiTypes.MapiString))
                    name = ((MapiTypes.MapiString)values[0, 1]).Value;

                if (name.Length == 0 || entry == null)
                    throw new Exception("Error getting PST props!");

                IMsgStore msgStore;
                error = pstSession.OpenMsgStore(_Handle, entry, Guid.Empty, 0, out msgStore);

                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);


                tags = new Tags[] { Tags.IpmsubtreeEID };
                // The placeholder array is replaced by the GetProps output.
                MapiTypes.Value[] newVals = new MapiTypes.Value[] { new MapiTypes.MapiBinary(Tags.IpmsubtreeEID, new byte[0]) };

                error = msgStore.GetProps(tags, 0, out newVals);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                // The IPM subtree root id read from the store leads to the top-level folders
                // listed next.
                ENTRYID ee = new ENTRYID(((MapiTypes.MapiBinary)newVals[0]).Value);

                IUnknown u = null;
                error = msgStore.OpenEntry(ee, Guid.Empty, 0, out t, out u);

                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                if (t != MAPI.TYPE.FOLDER)
                    throw new Exception("Error: Wrong type");
                if (u == null)
                    throw new Exception("Error: Expected folder is NULL");

                IMAPIFolder o = (IMAPIFolder)u;
                IUnknown propBag = null;

                // The folder hierarchy is opened as a table through OpenProperty, listing that
                // root's direct subfolders.
                error = o.OpenProperty(
                    Tags.ContainerHierarchy,	// property
                    IMAPITable.IID,				// interface
                    0,							// level
                    0,							// flags
                    out propBag);				// pointer to prop

                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                if (propBag == null)
                    throw new Exception("Error: Expected table is NULL");

                IMAPITable o2 = (IMAPITable)propBag;

                tags = new Tags[] { Tags.EntryId, Tags.DisplayName, Tags.Subfolders };
                error = o2.SetColumns(tags, 0);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                // At most 50 subfolder rows are read, so a matching folder beyond that count is
                // not found.
                error = o2.QueryRows(50, 0, out values);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                u.Dispose();
                o.Dispose();
                propBag.Dispose();
                o2.Dispose();

                #region open inb
                ENTRYID inbox = null;

                // Takes the first subfolder whose lower-cased display name equals the literal; no
                // match throws.
                for (int i = 0; i <= values.GetUpperBound(0); i++)
                {
                    string n = ((MapiTypes.MapiString)values[i, 1]).Value;

                    if (n.ToLower().Equals("posteingang"))
                    {
                        inbox = new ENTRYID(((MapiTypes.MapiBinary)values[i, 0]).Value);
                        break;
                    }
                }
                if (inbox == null)
                    throw new Exception("Error: Couldn't find inbox folder!");

                error = msgStore.OpenEntry(inbox, Guid.Empty, 0, out t, out u);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);
                if (t != MAPI.TYPE.FOLDER)
                    throw new Exception("Error: Wrong type");
                if (u == null)
                    throw new Exception("Error: Expected folder is NULL");

                o = (IMAPIFolder)u;

                error = o.GetContentsTable(0, out o2);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                tags = new Tags[] { Tags.SenderName, Tags.Subject };
                error = o2.SetColumns(tags, 0);

                // Reads up to the first 50 rows of sender name and subject from the folder's
                // contents table.
                error = o2.QueryRows(50, 0, out values);
                if (error != Error.SUCCESS)
                    throw new Exception("Error: " + error);

                u.Dispose();
                o.Dispose();
                o2.Dispose();

                msgStore.Dispose();
                #endregion
                string mail = "";
                for (int i = 0; i <= values.GetUpperBound(0); i++)
                {
                    // Each row adds a line such as Msg from "S": T followed by CRLF, and the
                    // columns are read as MapiString values.
                    mail += string.Format("Msg from \"{0}\": {1}\r\n", ((MapiTypes.MapiString)values[i, 0]).Value, ((MapiTypes.MapiString)values[i, 1]).Value);
                }

                return mail;
            }
            finally
            {
                // Runs on success and on every exception thrown after the profile was created: the
                // temporary session is logged off first, then the profile is deleted.
                if (pstSession != null)
                {
                    pstSession.Logoff(IntPtr.Zero, 0);
                    pstSession.Dispose();
                }
                profAdmin.DeleteProfile(sProfileName, 0);
                profAdmin.Dispose();
            }
        }

        public void SendEmail(string from, string to, string subject, string body, string attachments, bool attachByVal, string MAPIProfileName)
        {
            Helper helper = new Helper();
            // Passes null for the two arguments after the recipient and forwards the rest
            // unchanged.
            helper.SendEmail(from, to, null, null, subject, body, attachments, attachByVal, MAPIProfileName);
        }

        public string MyProfile()
        {
            string mail = "";
            IMAPITable iMAPITableMessageStore = null;
            session.GetStatusTable(0, out iMAPITableMessageStore);

            #region get must-have-props
            Tags[] tags = { Tags.ProfileName, Tags.ResourceType };
            iMAPITableMessageStore.SetColumns(tags, __MAPI33__INTERNALS__.MAPITable.FLAGS.ASYNC);
            int nRows = 0;
            // The row count from GetRowCount is used as the number of status rows requested, so
            // every row is read with the profile name and resource type columns.
            iMAPITableMessageStore.GetRowCount(out nRows);
            MapiTypes.Value[,] myProps = null;
            iMAPITableMessageStore.QueryRows(nRows, 0, out myProps);
            #endregion
            return mail;
        }
    }
}
