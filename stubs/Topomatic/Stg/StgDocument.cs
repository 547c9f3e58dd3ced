// Stand-in of the CAD host's API: an Stg document (a body node) saved to and loaded from a stream in the stand-in's own binary format.
using System.IO;
using System.Text;

namespace Topomatic.Stg
{
    /// <summary>
    /// The host's binary Stg format cannot be had; this stand-in writes "STG1" followed by the body node
    /// (per value: name, tag, value; arrays as type, count and nodes) with a <see cref="BinaryWriter"/> in UTF-8.
    /// </summary>
    public class StgDocument
    {
        private static readonly byte[] Magic = Encoding.ASCII.GetBytes("STG1");

        public StgDocument()
        {
            Body = new StgNode();
        }

        public StgNode Body { get; private set; }

        public void SaveToStreamAsBinary(Stream stream)
        {
            using (var writer = new BinaryWriter(stream, Encoding.UTF8, true))
            {
                writer.Write(Magic);
                Body.Write(writer);
            }
        }

        public void LoadFromStreamAsBinary(Stream stream)
        {
            using (var reader = new BinaryReader(stream, Encoding.UTF8, true))
            {
                var magic = reader.ReadBytes(Magic.Length);
                if (magic.Length != Magic.Length || Encoding.ASCII.GetString(magic) != "STG1")
                    throw new InvalidDataException("The stream does not hold an Stg document.");
                var body = new StgNode();
                body.Read(reader);
                Body = body;
            }
        }
    }
}
