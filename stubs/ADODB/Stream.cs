// Stands in for ADODB (ActiveX Data Objects, COM): a text Stream held in memory.
using System;
using System.Text;

namespace ADODB
{
    public class Stream
    {
        private readonly StringBuilder _text = new StringBuilder();
        private bool _open;

        /// <summary>The place (in characters) that ReadText reads from; writing always appends.</summary>
        public int Position { get; set; }

        public void Open(object Source = null, object Mode = null, object Options = null, string UserName = "", string Password = "")
        {
            _text.Clear();
            Position = 0;
            _open = true;
        }

        public void WriteText(string Data, int Options = 0)
        {
            if (!_open) throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            _text.Append(Data);
            Position = _text.Length;
        }

        /// <summary>The text from Position on (NumChars of it when given, -1 all).</summary>
        public string ReadText(int NumChars = -1)
        {
            if (!_open) throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            int n = NumChars < 0 ? _text.Length - Position : Math.Min(NumChars, _text.Length - Position);
            string s = _text.ToString(Position, n);
            Position += n;
            return s;
        }

        public void Close() => _open = false;
    }
}
