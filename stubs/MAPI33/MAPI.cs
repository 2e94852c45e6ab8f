// Stands in for MAPI33, the third-party Extended MAPI wrapper that 014 ExtendedMAPIWrapper calls
// (no MAPI subsystem runs here). Only the members that 014 calls are here.
// The message store is the folder named by the setting MAPI33_STORE (an environment variable;
// default: the user's local application data folder + "MAPI33"): each mail folder is a sub-folder
// ("Outbox" is the outbox), each message an XML file in it, and the address book is the file
// addressbook.txt there (one mail user a line: given name, surname, e-mail address, tab-separated).
// A personal folder file (the PST path given to a message service) is a zip of such a folder.
// No spooler runs, so a submitted message stays in the outbox; the address dialog is not shown
// and every mail user of the address book counts as picked; every profile opens the same store.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MAPI33.MapiTypes;

namespace MAPI33
{
    public enum Error
    {
        SUCCESS = 0,
        OK = 0,
        CALL_FAILED = unchecked((int)0x80004005),
        INVALID_ENTRYID = unchecked((int)0x80040107),
        NOT_FOUND = unchecked((int)0x8004010F),
        AMBIGUOUS_RECIP = unchecked((int)0x80040700),
    }

    public enum Tags : uint
    {
        Null = 0x00000001, PR_NULL = 0x00000001,
        PR_ENTRYID = 0x0FFF0102, EntryId = 0x0FFF0102,
        PR_DISPLAY_NAME = 0x3001001E, DisplayName = 0x3001001E,
        PR_ADDRTYPE = 0x3002001E,
        PR_EMAIL_ADDRESS = 0x3003001E, ANSI_EmailAddress = 0x3003001E,
        PR_EMAIL_ADDRESS_W = 0x3003001F, EmailAddress = 0x3003001F,
        PR_SMTP_ADDRESS = 0x39FE001E, ANSI_SmtpAddress = 0x39FE001E,
        PR_SMTP_ADDRESS_W = 0x39FE001F, SmtpAddress = 0x39FE001F,
        PR_GIVEN_NAME = 0x3A06001E, ANSI_GivenName = 0x3A06001E,
        PR_GIVEN_NAME_W = 0x3A06001F, GivenName = 0x3A06001F,
        PR_SURNAME = 0x3A11001E, ANSI_SurName = 0x3A11001E,
        PR_SURNAME_W = 0x3A11001F, SurName = 0x3A11001F,
        PR_RECIPIENT_TYPE = 0x0C150003,
        PR_SUBJECT = 0x0037001E, Subject = 0x0037001E,
        PR_SENDER_NAME = 0x0C1A001E, SenderName = 0x0C1A001E,
        PR_RECEIVED_BY_NAME = 0x0040001E,
        PR_SENT_REPRESENTING_EMAIL_ADDRESS = 0x0065001E,
        PR_RCVD_REPRESENTING_EMAIL_ADDRESS = 0x0078001E,
        PR_DISPLAY_CC = 0x0E03001E,
        PR_DISPLAY_BCC = 0x0E02001E,
        PR_BODY = 0x1000001E,
        PR_BODY_HTML = 0x1013001E,
        PR_IMPORTANCE = 0x00170003,
        PR_DELETE_AFTER_SUBMIT = 0x0E01000B,
        PR_ATTACH_SIZE = 0x0E200003,
        PR_ATTACH_NUM = 0x0E210003,
        PR_ATTACH_DATA_BIN = 0x37010102,
        PR_ATTACH_FILENAME = 0x3704001E,
        PR_ATTACH_METHOD = 0x37050003,
        PR_ATTACH_LONG_FILENAME = 0x3707001E,
        PR_ATTACH_PATHNAME = 0x3708001E,
        PR_RENDERING_POSITION = 0x370B0003,
        PR_ATTACH_LONG_PATHNAME = 0x370D001E,
        PR_DEFAULT_STORE = 0x3400000B,
        IpmsubtreeEID = 0x35E00102,
        PR_IPM_OUTBOX_ENTRYID = 0x35E20102,
        Subfolders = 0x360A000B,
        ContainerHierarchy = 0x360E000D,
        ServiceUID = 0x3D0C0102,
        ProfileName = 0x3D12001E,
        ResourceType = 0x3E030003,
        PstPath = 0x6700001E,
    }

    public static class WellKnownValues
    {
        public enum PR_ATTACH_METHOD { ATTACH_BY_REF_RESOLVE = 3 }
    }

    public class ENTRYID
    {
        public byte[] ab;

        public ENTRYID(byte[] ab) { this.ab = ab; }

        // An entry ID here is the text "kind:key", e.g. "folder:/path/Outbox".
        internal static byte[] Make(string kind, string key) { return Encoding.UTF8.GetBytes(kind + ":" + key); }

        internal string Kind { get { string s = Encoding.UTF8.GetString(ab); return s.Substring(0, Math.Max(0, s.IndexOf(':'))); } }

        internal string Key { get { string s = Encoding.UTF8.GetString(ab); return s.Substring(s.IndexOf(':') + 1); } }
    }

    public class ADRENTRY
    {
        public Value[] PropVals;

        public ADRENTRY(int count) { PropVals = new Value[count]; }
    }

    public class ADRPARM
    {
        public enum DESTCOMPS { TO = 1 }

        public string Caption;
        public uint Flags;
        public int DestFields;
        public string DestWellsTitle;
        public DESTCOMPS[] DestComps;
        public string[] DestTitles;
    }

    public class SPropProblem
    {
    }

    public static class MAPI
    {
        [Flags]
        public enum FLAGS { LOGON_UI = 0x1, NEW_SESSION = 0x2, EXTENDED = 0x20, USE_DEFAULT = 0x40, NO_MAIL = 0x8000 }

        public enum TYPE { STORE = 1, ADDRBOOK = 2, FOLDER = 3, MESSAGE = 5, MAILUSER = 6, MAPI_MAILUSER = 6, ATTACH = 7 }

        // Profiles made through AdminProfiles, by name, with their message services.
        internal static readonly Dictionary<string, List<IMsgServiceAdmin.Service>> Profiles = new Dictionary<string, List<IMsgServiceAdmin.Service>>(StringComparer.OrdinalIgnoreCase);

        internal static string StoreFolder
        {
            get
            {
                return Environment.GetEnvironmentVariable("MAPI33_STORE") ??
                    Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "MAPI33");
            }
        }

        public static Error Initialize(object init) { return Error.SUCCESS; }

        public static void Uninitialize() { }

        public static Error LogonEx(IntPtr uiParam, string profileName, string password, FLAGS flags, out IMAPISession session)
        {
            session = new IMAPISession(StoreFolder, profileName);
            return Error.SUCCESS;
        }

        public static Error AdminProfiles(int flags, out IProfAdmin admin)
        {
            admin = new IProfAdmin();
            return Error.SUCCESS;
        }
    }
}

// The flag sets, reached both by these names and by the objects' names (IMessage.FLAGS = Message.FLAGS).
namespace __MAPI33__INTERNALS__
{
    public abstract class AddrBook : MAPI33.IUnknown
    {
        public enum FLAGS { NONE = 0, None = 0, DIALOG = 0x8, BEST_ACCESS = 0x10 }
    }

    public abstract class MsgServiceAdmin : MAPI33.IUnknown
    {
        public enum FLAGS { NONE = 0, UI_ALLOWED = 0x2 }
    }

    public abstract class MAPITable : MAPI33.IUnknown
    {
        public enum FLAGS { NONE = 0, None = 0, ASYNC = 0x1 }
    }
}

namespace MAPI33
{
    public abstract class AddrBook : __MAPI33__INTERNALS__.AddrBook { }

    public abstract class MAPIProp : IUnknown
    {
        public enum FLAGS { NONE = 0, None = 0 }
    }

    public abstract class MsgStore : IMAPIProp
    {
        public new enum FLAGS { NONE = 0, MODIFY = 0x1, BEST_ACCESS = 0x10 }
    }

    public abstract class Message : IMAPIProp
    {
        public new enum FLAGS { NONE = 0, None = 0, KEYPART_ONLY = 0x1, UseEntryIDs = 0x2, BEST_ACCESS = 0x10 }
    }
}
