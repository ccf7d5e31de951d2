// Stand-in for Jayrock's JsonTextWriter (Jayrock is not served here), with only the members that
// 002, 006 and 007 call. It writes compact JSON straight through to its TextWriter: commas and
// colons come from the calls, names and strings are quoted and escaped, numbers go out as given.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace Jayrock.Json
{
    public class JsonTextWriter : IDisposable
    {
        private readonly TextWriter _writer;
        // One entry per open object or array: true once it holds an item.
        private readonly Stack<bool> _containers = new Stack<bool>();
        private bool _afterMember;

        public JsonTextWriter() : this(new StringWriter()) { }

        public JsonTextWriter(TextWriter writer)
        {
            _writer = writer;
        }

        public void WriteStartObject() { WriteValue("{"); _containers.Push(false); }

        public void WriteEndObject() { WriteEnd('}'); }

        public void WriteStartArray() { WriteValue("["); _containers.Push(false); }

        public void WriteEndArray() { WriteEnd(']'); }

        public void WriteMember(string name)
        {
            WriteSeparator();
            _writer.Write(Quote(name));
            _writer.Write(':');
            _afterMember = true;
        }

        public void WriteString(string value) { WriteValue(value == null ? "null" : Quote(value)); }

        public void WriteNumber(string value) { WriteValue(value); }

        public void WriteNumber(int value) { WriteValue(value.ToString(CultureInfo.InvariantCulture)); }

        public void WriteBoolean(bool value) { WriteValue(value ? "true" : "false"); }

        // The text written so far, when the writer is a StringWriter (the parameterless constructor).
        public override string ToString() { return _writer.ToString(); }

        public void Dispose() { _writer.Flush(); }

        private void WriteValue(string text)
        {
            WriteSeparator();
            _afterMember = false;
            _writer.Write(text);
        }

        private void WriteEnd(char bracket)
        {
            if (_containers.Count > 0) _containers.Pop();
            _afterMember = false;
            _writer.Write(bracket);
        }

        // A value right after its member name takes no comma; any other item after the first does.
        private void WriteSeparator()
        {
            if (_afterMember || _containers.Count == 0) return;
            if (_containers.Pop()) _writer.Write(',');
            _containers.Push(true);
        }

        private static string Quote(string s)
        {
            var sb = new StringBuilder(s.Length + 2).Append('"');
            foreach (char c in s)
            {
                switch (c)
                {
                    case '"': sb.Append("\\\""); break;
                    case '\\': sb.Append("\\\\"); break;
                    case '\n': sb.Append("\\n"); break;
                    case '\r': sb.Append("\\r"); break;
                    case '\t': sb.Append("\\t"); break;
                    case '\b': sb.Append("\\b"); break;
                    case '\f': sb.Append("\\f"); break;
                    default:
                        if (c < ' ') sb.Append("\\u").Append(((int)c).ToString("x4"));
                        else sb.Append(c);
                        break;
                }
            }
            return sb.Append('"').ToString();
        }
    }
}
