// Stand-in of the CAD host's API: a node of the host's hierarchical storage (named values and arrays of nodes).
using System;
using System.Collections.Generic;
using System.IO;

namespace Topomatic.Stg
{
    /// <summary>Named values (Double, Int32, String) and named arrays of child nodes, kept in insertion order.</summary>
    public class StgNode
    {
        private readonly List<string> _order = new List<string>();
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.Ordinal);

        public bool IsExists(string name)
        {
            return name != null && _values.ContainsKey(name);
        }

        public void AddDouble(string name, double value)
        {
            Set(name, value);
        }

        public double GetDouble(string name, double defaultValue)
        {
            object value;
            if (!_values.TryGetValue(name, out value)) return defaultValue;
            if (value is double d) return d;
            if (value is int i) return i;
            return defaultValue;
        }

        public void AddInt32(string name, int value)
        {
            Set(name, value);
        }

        public int GetInt32(string name, int defaultValue)
        {
            object value;
            if (_values.TryGetValue(name, out value) && value is int i) return i;
            return defaultValue;
        }

        public void AddString(string name, string value)
        {
            Set(name, value ?? string.Empty);
        }

        public string GetString(string name, string defaultValue)
        {
            object value;
            if (_values.TryGetValue(name, out value) && value is string s) return s;
            return defaultValue;
        }

        public StgArray AddArray(string name, StgType type)
        {
            var array = new StgArray(type);
            Set(name, array);
            return array;
        }

        /// <summary>Returns the array stored under the name, or Nothing when there is none.</summary>
        public StgArray GetArray(string name, StgType type)
        {
            object value;
            if (_values.TryGetValue(name, out value) && value is StgArray a && a.Type == type) return a;
            return null;
        }

        private void Set(string name, object value)
        {
            if (name == null) throw new ArgumentNullException(nameof(name));
            if (!_values.ContainsKey(name)) _order.Add(name);
            _values[name] = value;
        }

        // Tags of the stand-in's own binary format (see StgDocument).
        private const byte TagDouble = 1, TagInt32 = 2, TagString = 3, TagArray = 4;

        internal void Write(BinaryWriter writer)
        {
            writer.Write(_order.Count);
            foreach (var name in _order)
            {
                writer.Write(name);
                var value = _values[name];
                if (value is double d) { writer.Write(TagDouble); writer.Write(d); }
                else if (value is int i) { writer.Write(TagInt32); writer.Write(i); }
                else if (value is string s) { writer.Write(TagString); writer.Write(s); }
                else
                {
                    var array = (StgArray)value;
                    writer.Write(TagArray);
                    writer.Write((int)array.Type);
                    writer.Write(array.Count);
                    for (int k = 0; k < array.Count; k++) array.GetNode(k).Write(writer);
                }
            }
        }

        internal void Read(BinaryReader reader)
        {
            _order.Clear();
            _values.Clear();
            int count = reader.ReadInt32();
            for (int n = 0; n < count; n++)
            {
                string name = reader.ReadString();
                byte tag = reader.ReadByte();
                switch (tag)
                {
                    case TagDouble: Set(name, reader.ReadDouble()); break;
                    case TagInt32: Set(name, reader.ReadInt32()); break;
                    case TagString: Set(name, reader.ReadString()); break;
                    case TagArray:
                        var array = AddArray(name, (StgType)reader.ReadInt32());
                        int items = reader.ReadInt32();
                        for (int k = 0; k < items; k++) array.AddNode().Read(reader);
                        break;
                    default: throw new InvalidDataException("Unknown Stg value tag " + tag + ".");
                }
            }
        }
    }
}
