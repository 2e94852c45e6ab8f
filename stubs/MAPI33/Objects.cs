// Stands in for MAPI33's objects (session, stores, folders, messages, address book, tables,
// profile administration), the third-party Extended MAPI wrapper that 014 ExtendedMAPIWrapper
// calls. They keep their data in files as MAPI.cs describes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;
using MAPI33.MapiTypes;

namespace MAPI33
{
    /// <summary>
    /// Imitates the MAPI33 objects with plain classes that keep each property in a dictionary keyed
    /// by property id, and map stores, folders and messages onto directories and XML files. A
    /// session lists stores unpacked from zipped personal folder files configured on profile
    /// services, newest first, then the default store. Folders and messages open from entry IDs
    /// that carry their paths, and a message writes its properties, recipients and attachments to
    /// its file on save or submit.
    /// </summary>
    public abstract class IUnknown : IDisposable
    {
        public virtual void Dispose() { }
    }

    /// <summary>An object with properties, kept by property id.</summary>
    public class IMAPIProp : MAPIProp
    {
        internal readonly Dictionary<uint, Value> Props = new Dictionary<uint, Value>();

        internal IMAPIProp() { }

        internal void Set(Tags tag, object raw) { Props[(uint)tag >> 16] = Value.Make(tag, raw); }

        internal Value Get(Tags tag)
        {
            Value v;
            Value typed = Props.TryGetValue((uint)tag >> 16, out v) ? Value.Make(tag, v.Raw) : null;
            return typed ?? new MapiError(tag);
        }

        public Error GetProps(Tags[] tags, FLAGS flags, out Value[] values)
        {
            // Properties the object lacks come back as PT_ERROR values, yet the call still returns
            // SUCCESS; Extended MAPI returns the warning MAPI_W_ERRORS_RETURNED in that case.
            values = tags.Select(Get).ToArray();
            return Error.SUCCESS;
        }

        public Error SetProps(Value[] values, out SPropProblem[] problems)
        {
            foreach (Value v in values.Where(v => v != null))
                Props[(uint)v.PropTag >> 16] = v;
            problems = new SPropProblem[0];
            return Error.SUCCESS;
        }

        public virtual Error SaveChanges(FLAGS flags) { return Error.SUCCESS; }

        /// <summary>A binary property opens as a stream.</summary>
        public virtual Error OpenProperty(Tags tag, Guid iid, int interfaceOptions, FLAGS flags, out IUnknown obj)
        {
            // Only binary properties open as a stream here, and the interface id is ignored;
            // Extended MAPI also opens string properties such as PR_BODY as streams, which give
            // NOT_FOUND in this stub.
            MapiBinary data = Get(tag) as MapiBinary;
            obj = data == null ? null : new IStream(data.Value);
            return data == null ? Error.NOT_FOUND : Error.SUCCESS;
        }

        internal XElement ToXml(string name) { return ToXml(name, Props.Values); }

        internal static XElement ToXml(string name, IEnumerable<Value> values)
        {
            return new XElement(name, values.Select(v => new XElement("prop",
                new XAttribute("tag", ((uint)v.PropTag).ToString("X8")), v.Text)));
        }

        internal static Value[] FromXml(XElement x)
        {
            return x.Elements("prop").Select(p => Value.Parse(
                (Tags)uint.Parse(p.Attribute("tag").Value, NumberStyles.HexNumber), p.Value)).ToArray();
        }

        internal void Read(XElement x) { SetProps(FromXml(x), out _); }
    }

    public class IMAPITable : __MAPI33__INTERNALS__.MAPITable
    {
        public static readonly Guid IID = new Guid("00020301-0000-0000-C000-000000000046");

        private readonly List<IMAPIProp> rows;
        private Tags[] columns = new Tags[0];
        private int position;

        internal IMAPITable(IEnumerable<IMAPIProp> rows) { this.rows = rows.ToList(); }

        public Error SetColumns(Tags[] tags, FLAGS flags)
        {
            columns = tags;
            return Error.SUCCESS;
        }

        /// <summary>The next rows from the current position, at most count.</summary>
        public Error QueryRows(int count, FLAGS flags, out Value[,] values)
        {
            int n = Math.Max(0, Math.Min(count, rows.Count - position));
            values = new Value[n, columns.Length];
            for (int r = 0; r < n; r++)
                for (int c = 0; c < columns.Length; c++)
                    values[r, c] = rows[position + r].Get(columns[c]);
            position += n;
            return Error.SUCCESS;
        }

        public Error GetRowCount(out int count)
        {
            count = rows.Count;
            return Error.SUCCESS;
        }
    }

    public class IStream : IUnknown
    {
        public static readonly Guid IID = new Guid("0000000C-0000-0000-C000-000000000046");

        private readonly MemoryStream data;

        internal IStream(byte[] bytes) { data = new MemoryStream(bytes, false); }

        public Error Read(byte[] buffer, uint count, out int read)
        {
            read = data.Read(buffer, 0, (int)Math.Min(count, buffer.Length));
            return Error.SUCCESS;
        }
    }

    public class IMAPISession : IUnknown
    {
        public enum FLAGS { NONE = 0, None = 0, MODIFY = 0x1, BEST_ACCESS = 0x10 }

        private readonly string folder;
        private readonly string profile;

        internal IMAPISession(string folder, string profile)
        {
            this.folder = folder;
            this.profile = profile;
        }

        /// <summary>The stores opened from files (newest first), then the default store.</summary>
        private List<IMsgStore> Stores()
        {
            List<IMsgStore> stores = MAPI.Profiles.Values.SelectMany(s => s).Where(s => s.Store != null)
                .OrderByDescending(s => s.Opened).Select(s => s.Store).ToList();
            stores.Add(new IMsgStore(folder, "Personal Folders", true));
            return stores;
        }

        public Error GetMsgStoresTable(FLAGS flags, out IMAPITable table)
        {
            table = new IMAPITable(Stores());
            return Error.SUCCESS;
        }

        public Error OpenMsgStore(IntPtr uiParam, ENTRYID entry, Guid iid, FLAGS flags, out IMsgStore store)
        {
            store = Stores().FirstOrDefault(s => entry.Kind == "store" && s.Root == entry.Key);
            return store == null ? Error.NOT_FOUND : Error.SUCCESS;
        }

        public Error OpenEntry(ENTRYID entry, Guid iid, FLAGS flags, out MAPI.TYPE type, out IUnknown obj)
        {
            IMsgStore store;
            // Only store entry IDs open through the session here, and the type is reported as
            // STORE even on failure; a MAPI session also opens folders and messages from their
            // entry IDs.
            Error error = OpenMsgStore(IntPtr.Zero, entry, iid, flags, out store);
            type = MAPI.TYPE.STORE;
            obj = store;
            return error;
        }

        public Error OpenAddressBook(IntPtr uiParam, Guid iid, FLAGS flags, out IAddrBook book)
        {
            book = new IAddrBook(Path.Combine(folder, "addressbook.txt"));
            return Error.SUCCESS;
        }

        public Error GetStatusTable(FLAGS flags, out IMAPITable table)
        {
            IMAPIProp row = new IMAPIProp();
            row.Set(Tags.ProfileName, profile ?? "");
            row.Set(Tags.ResourceType, 39); // the MAPI subsystem's row
            table = new IMAPITable(new[] { row });
            return Error.SUCCESS;
        }

        public Error Logoff(IntPtr uiParam, FLAGS flags) { return Error.SUCCESS; }
    }

    /// <summary>A store is a folder; its root is the top of the mail folders, "Outbox" the outbox.</summary>
    public class IMsgStore : MsgStore
    {
        internal readonly string Root;

        internal IMsgStore(string root, string name, bool isDefault)
        {
            Root = Path.GetFullPath(root);
            Directory.CreateDirectory(Path.Combine(Root, "Outbox"));
            Set(Tags.PR_ENTRYID, ENTRYID.Make("store", Root));
            Set(Tags.PR_DISPLAY_NAME, name);
            Set(Tags.PR_DEFAULT_STORE, isDefault);
            Set(Tags.IpmsubtreeEID, ENTRYID.Make("folder", Root));
            Set(Tags.PR_IPM_OUTBOX_ENTRYID, ENTRYID.Make("folder", Path.Combine(Root, "Outbox")));
        }

        public Error OpenEntry(ENTRYID entry, Guid iid, FLAGS flags, out MAPI.TYPE type, out IUnknown obj)
        {
            type = entry.Kind == "message" ? MAPI.TYPE.MESSAGE : MAPI.TYPE.FOLDER;
            obj = null;
            if (entry.Kind == "folder" && Directory.Exists(entry.Key))
                obj = new IMAPIFolder(entry.Key);
            else if (entry.Kind == "message" && File.Exists(entry.Key))
                obj = IMessage.Load(entry.Key);
            return obj == null ? Error.NOT_FOUND : Error.SUCCESS;
        }
    }

    /// <summary>A mail folder: its sub-folders are folders, its .xml files messages.</summary>
    public class IMAPIFolder : IMAPIProp
    {
        public new enum FLAGS { NONE = 0, None = 0 }

        private readonly string dir;

        internal IMAPIFolder(string dir)
        {
            this.dir = dir;
            Set(Tags.PR_ENTRYID, ENTRYID.Make("folder", dir));
            Set(Tags.PR_DISPLAY_NAME, Path.GetFileName(dir));
            Set(Tags.Subfolders, Directory.GetDirectories(dir).Length > 0);
        }

        public Error CreateMessage(Guid iid, FLAGS flags, out IMessage message)
        {
            message = new IMessage(Path.Combine(dir, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") + "-" + Guid.NewGuid().ToString("N") + ".xml"));
            return Error.SUCCESS;
        }

        public Error GetContentsTable(FLAGS flags, out IMAPITable table)
        {
            table = new IMAPITable(Directory.GetFiles(dir, "*.xml").OrderBy(f => f, StringComparer.Ordinal).Select(IMessage.Load));
            return Error.SUCCESS;
        }

        /// <summary>The hierarchy opens as a table of the sub-folders.</summary>
        public override Error OpenProperty(Tags tag, Guid iid, int interfaceOptions, MAPIProp.FLAGS flags, out IUnknown obj)
        {
            if (tag != Tags.ContainerHierarchy)
                return base.OpenProperty(tag, iid, interfaceOptions, flags, out obj);
            obj = new IMAPITable(Directory.GetDirectories(dir).OrderBy(d => d, StringComparer.Ordinal).Select(d => new IMAPIFolder(d)));
            return Error.SUCCESS;
        }
    }

    /// <summary>A message, written to its file (XML: props, recipients, attachments) when saved or submitted.</summary>
    public class IMessage : Message
    {
        private readonly string file;
        private readonly List<Value[]> recipients = new List<Value[]>();
        internal readonly List<IAttachment> Attachments = new List<IAttachment>();
        private int created;

        internal IMessage(string file)
        {
            this.file = file;
            Set(Tags.PR_ENTRYID, ENTRYID.Make("message", file));
        }

        internal static IMessage Load(string file)
        {
            XElement x = XElement.Load(file);
            IMessage message = new IMessage(file);
            message.Read(x);
            message.Set(Tags.PR_ENTRYID, ENTRYID.Make("message", file));
            message.recipients.AddRange(x.Elements("recipient").Select(FromXml));
            foreach (XElement a in x.Elements("attachment"))
            {
                IAttachment attachment = new IAttachment(message);
                attachment.Read(a);
                message.Attachments.Add(attachment);
            }
            message.created = message.Attachments.Count;
            return message;
        }

        /// <summary>Each call adds its entries to the recipients.</summary>
        public Error ModifyRecipients(FLAGS flags, ADRENTRY[] entries)
        {
            recipients.AddRange(entries.Select(e => e.PropVals.Where(v => v != null).ToArray()));
            return Error.SUCCESS;
        }

        public Error CreateAttach(Guid iid, FLAGS flags, out int number, out IAttachment attachment)
        {
            number = created++;
            attachment = new IAttachment(this);
            attachment.Set(Tags.PR_ATTACH_NUM, number);
            return Error.SUCCESS;
        }

        public Error GetAttachmentTable(FLAGS flags, out IMAPITable table)
        {
            table = new IMAPITable(Attachments);
            return Error.SUCCESS;
        }

        public Error OpenAttach(uint number, Guid iid, FLAGS flags, out IAttachment attachment)
        {
            attachment = Attachments.FirstOrDefault(a => Equals(a.Get(Tags.PR_ATTACH_NUM).Raw, (int)number));
            return attachment == null ? Error.NOT_FOUND : Error.SUCCESS;
        }

        public override Error SaveChanges(MAPIProp.FLAGS flags)
        {
            new XElement("message", ToXml("message").Elements(),
                recipients.Select(r => ToXml("recipient", r)),
                Attachments.Select(a => a.ToXml("attachment"))).Save(file);
            return Error.SUCCESS;
        }

        /// <summary>No spooler runs: the message is saved where it is (the outbox).</summary>
        public Error SubmitMessage(FLAGS flags) { return SaveChanges(MAPIProp.FLAGS.NONE); }
    }

    public class IAttachment : IMAPIProp
    {
        private readonly IMessage message;

        internal IAttachment(IMessage message) { this.message = message; }

        /// <summary>Saving puts the attachment into its message.</summary>
        public override Error SaveChanges(FLAGS flags)
        {
            if (!message.Attachments.Contains(this))
                message.Attachments.Add(this);
            return Error.SUCCESS;
        }
    }

    public class IMailUser : IMAPIProp
    {
        internal IMailUser(string display, string given, string surname, string type, string address, byte[] entryId)
        {
            Set(Tags.PR_ENTRYID, entryId);
            Set(Tags.PR_DISPLAY_NAME, display);
            Set(Tags.PR_ADDRTYPE, type);
            Set(Tags.PR_EMAIL_ADDRESS, address);
            if (type == "SMTP") Set(Tags.PR_SMTP_ADDRESS, address);
            if (given != null) Set(Tags.PR_GIVEN_NAME, given);
            if (surname != null) Set(Tags.PR_SURNAME, surname);
        }

        internal string Text(Tags tag) { return Get(tag).Raw as string ?? ""; }

        /// <summary>Exactly: the display name or address is the text; else one of the names or the address starts with it.</summary>
        internal bool Fits(string text, bool exactly)
        {
            if (exactly)
                return new[] { Tags.PR_DISPLAY_NAME, Tags.PR_EMAIL_ADDRESS }.Any(t => string.Equals(Text(t), text, StringComparison.OrdinalIgnoreCase));
            return text.Length > 0 && new[] { Tags.PR_DISPLAY_NAME, Tags.PR_GIVEN_NAME, Tags.PR_SURNAME, Tags.PR_EMAIL_ADDRESS }
                .Any(t => Text(t).StartsWith(text, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The given values with this entry's name, address type, address and entry ID in place of theirs.</summary>
        internal Value[] Resolve(IEnumerable<Value> given)
        {
            Value[] own = new[] { Tags.PR_DISPLAY_NAME, Tags.PR_ADDRTYPE, Tags.PR_EMAIL_ADDRESS, Tags.PR_ENTRYID }.Select(Get).ToArray();
            return given.Where(v => v != null && !own.Any(o => (uint)o.PropTag >> 16 == (uint)v.PropTag >> 16)).Concat(own).ToArray();
        }
    }

    /// <summary>The address book: the mail users of the store's addressbook.txt, and one-off entries.</summary>
    public class IAddrBook : AddrBook
    {
        private readonly List<IMailUser> users = new List<IMailUser>();

        internal IAddrBook(string file)
        {
            if (!File.Exists(file))
                return;
            foreach (string line in File.ReadAllLines(file).Where(l => l.Trim().Length > 0))
            {
                string[] f = (line + "\t\t").Split('\t');
                users.Add(new IMailUser((f[0] + " " + f[1]).Trim(), f[0], f[1], "SMTP", f[2], ENTRYID.Make("user", f[2])));
            }
        }

        /// <summary>Each entry's display name is looked up; with DIALOG the first of several matches is taken.</summary>
        public Error ResolveName(IntPtr uiParam, FLAGS flags, string title, ref ADRENTRY[] entries)
        {
            Error result = Error.SUCCESS;
            foreach (ADRENTRY entry in entries)
            {
                Value name = entry.PropVals.FirstOrDefault(v => v != null && v.PropTag == Tags.PR_DISPLAY_NAME);
                string text = name == null ? "" : name.Text;
                List<IMailUser> found = users.Where(u => u.Fits(text, true)).ToList();
                if (found.Count == 0)
                    found = users.Where(u => u.Fits(text, false)).ToList();
                if (found.Count == 0)
                    result = Error.NOT_FOUND;
                else if (found.Count > 1 && (flags & FLAGS.DIALOG) == 0)
                    result = Error.AMBIGUOUS_RECIP;
                else
                    entry.PropVals = found[0].Resolve(entry.PropVals);
            }
            return result;
        }

        public Error CreateOneOff(string name, string addressType, string address, FLAGS flags, out ENTRYID entry)
        {
            entry = new ENTRYID(ENTRYID.Make("oneoff", name + "\t" + addressType + "\t" + address));
            return Error.SUCCESS;
        }

        public Error OpenEntry(ENTRYID entry, Guid iid, FLAGS flags, out MAPI.TYPE type, out IUnknown obj)
        {
            type = MAPI.TYPE.MAILUSER;
            string[] f = entry.Key.Split('\t');
            obj = entry.Kind == "oneoff" && f.Length == 3 ? new IMailUser(f[0], null, null, f[1], f[2], entry.ab)
                : users.FirstOrDefault(u => entry.Kind == "user" && u.Text(Tags.PR_EMAIL_ADDRESS) == entry.Key);
            return obj == null ? Error.NOT_FOUND : Error.SUCCESS;
        }

        /// <summary>No dialog is shown: every mail user counts as picked.</summary>
        public Error Address(IntPtr uiParam, ref ADRPARM parms, ref ADRENTRY[] entries)
        {
            entries = users.Select(u => new ADRENTRY(0) { PropVals = u.Resolve(new Value[0]) }).ToArray();
            return Error.SUCCESS;
        }
    }

    public class IProfAdmin : IUnknown
    {
        public Error CreateProfile(string name, string password, IntPtr uiParam, int flags)
        {
            if (MAPI.Profiles.ContainsKey(name))
                return Error.CALL_FAILED;
            MAPI.Profiles[name] = new List<IMsgServiceAdmin.Service>();
            return Error.SUCCESS;
        }

        public Error AdminServices(string name, string password, IntPtr uiParam, int flags, out IMsgServiceAdmin admin)
        {
            List<IMsgServiceAdmin.Service> services;
            admin = MAPI.Profiles.TryGetValue(name, out services) ? new IMsgServiceAdmin(services) : null;
            return admin == null ? Error.NOT_FOUND : Error.SUCCESS;
        }

        /// <summary>Drops the profile and the folders its files were unpacked to.</summary>
        public Error DeleteProfile(string name, int flags)
        {
            List<IMsgServiceAdmin.Service> services;
            if (!MAPI.Profiles.TryGetValue(name, out services))
                return Error.NOT_FOUND;
            foreach (IMsgServiceAdmin.Service s in services.Where(s => s.Store != null))
                Directory.Delete(s.Store.Root, true);
            MAPI.Profiles.Remove(name);
            return Error.SUCCESS;
        }
    }

    public class IMsgServiceAdmin : __MAPI33__INTERNALS__.MsgServiceAdmin
    {
        internal class Service : IMAPIProp
        {
            internal static int Count;
            internal IMsgStore Store;
            internal int Opened;
        }

        private readonly List<Service> services;

        internal IMsgServiceAdmin(List<Service> services) { this.services = services; }

        public Error CreateMsgService(string service, string displayName, IntPtr uiParam, FLAGS flags)
        {
            Service s = new Service();
            s.Set(Tags.ServiceUID, Guid.NewGuid().ToByteArray());
            s.Set(Tags.DisplayName, displayName ?? service);
            services.Add(s);
            return Error.SUCCESS;
        }

        public Error GetMsgServiceTable(int flags, out IMAPITable table)
        {
            table = new IMAPITable(services);
            return Error.SUCCESS;
        }

        /// <summary>A PST path opens that file's store: the zip is unpacked to a folder of its own.</summary>
        public Error ConfigureMsgService(Guid uid, IntPtr uiParam, FLAGS flags, Value[] values)
        {
            Service s = services.FirstOrDefault(x => new Guid((byte[])x.Get(Tags.ServiceUID).Raw) == uid);
            if (s == null)
                return Error.NOT_FOUND;
            s.SetProps(values, out _);
            string file = s.Get(Tags.PstPath).Raw as string;
            // A missing file gives NOT_FOUND here, after the given values have already been stored
            // on the service; a real personal folder service creates a new file at that path.
            if (file == null || !File.Exists(file))
                return Error.NOT_FOUND;
            string folder = Path.Combine(Path.GetTempPath(), "MAPI33-" + Guid.NewGuid().ToString("N"));
            ZipFile.ExtractToDirectory(file, folder);
            s.Store = new IMsgStore(folder, Path.GetFileNameWithoutExtension(file), false);
            s.Opened = ++Service.Count;
            return Error.SUCCESS;
        }
    }
}
