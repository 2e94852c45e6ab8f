// Stands in for MAPI33's property values (MAPI33.MapiTypes), the third-party Extended MAPI wrapper
// that 014 ExtendedMAPIWrapper calls. A value's type follows its tag's low word, as in MAPI.
using System;
using System.Globalization;

namespace MAPI33.MapiTypes
{
    public abstract class Value
    {
        protected Value(Tags tag) { PropTag = tag; }

        public Tags PropTag { get; private set; }

        internal abstract object Raw { get; }

        internal virtual string Text { get { return Convert.ToString(Raw, CultureInfo.InvariantCulture); } }

        public override string ToString() { return Text; }

        /// <summary>The value of the tag's type holding raw, or null where raw is not of that type.</summary>
        internal static Value Make(Tags tag, object raw)
        {
            switch ((uint)tag & 0xFFFF)
            {
                case 0x001E: return raw is string ? new MapiString(tag, (string)raw) : null;
                case 0x001F: return raw is string ? new MapiUnicode(tag, (string)raw) : null;
                case 0x0102: return raw is byte[] ? new MapiBinary(tag, (byte[])raw) : null;
                case 0x0003: return raw is int ? new MapiInt32(tag, (int)raw) : null;
                case 0x000B: return raw is bool ? new MapiBoolean(tag, (bool)raw) : null;
            }
            return null;
        }

        /// <summary>Reads back what Text wrote for a value of this tag.</summary>
        internal static Value Parse(Tags tag, string text)
        {
            switch ((uint)tag & 0xFFFF)
            {
                case 0x0102: return Make(tag, Convert.FromBase64String(text));
                case 0x0003: return Make(tag, int.Parse(text, CultureInfo.InvariantCulture));
                case 0x000B: return Make(tag, bool.Parse(text));
            }
            return Make(tag, text);
        }
    }

    public class MapiString : Value
    {
        public MapiString(Tags tag, string value) : base(tag) { Value = value; }
        public string Value { get; private set; }
        internal override object Raw { get { return Value; } }
    }

    public class MapiUnicode : Value
    {
        public MapiUnicode(Tags tag, string value) : base(tag) { Value = value; }
        public string Value { get; private set; }
        internal override object Raw { get { return Value; } }
    }

    public class MapiBinary : Value
    {
        public MapiBinary(Tags tag, byte[] value) : base(tag) { Value = value; }
        public byte[] Value { get; private set; }
        internal override object Raw { get { return Value; } }
        internal override string Text { get { return Convert.ToBase64String(Value); } }
    }

    public class MapiInt32 : Value
    {
        public MapiInt32(Tags tag, int value) : base(tag) { Value = value; }
        public int Value { get; private set; }
        internal override object Raw { get { return Value; } }
    }

    public class MapiBoolean : Value
    {
        public MapiBoolean(Tags tag, bool value) : base(tag) { Value = value; }
        public bool Value { get; private set; }
        internal override object Raw { get { return Value; } }
    }

    /// <summary>What GetProps returns for a property that the object lacks (type PT_ERROR).</summary>
    public class MapiError : Value
    {
        internal MapiError(Tags tag) : base((Tags)(((uint)tag & 0xFFFF0000) | 0x000A)) { }
        internal override object Raw { get { return null; } }
    }
}
