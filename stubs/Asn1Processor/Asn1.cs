// Stand-in for the ASN.1 library LipingShare.LCLib.Asn1Processor, which no registry serves.
// Only the members that PrinoRen calls; it decodes and encodes DER (definite, minimal lengths).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace LipingShare.LCLib.Asn1Processor
{
    /// <summary>
    /// One DER element. A constructed element keeps its elements as children; an OCTET STRING whose
    /// content is itself whole DER shows it as children too, while Data keeps the raw content.
    /// A node with children encodes them as its content.
    /// </summary>
    public class Asn1Node
    {
        readonly List<Asn1Node> children = new List<Asn1Node>();

        public byte Tag { get; set; } = 0x30;
        public byte[] Data { get; set; } = new byte[0];
        public int ChildNodeCount => children.Count;

        public Asn1Node GetChildNode(int index) =>
            index >= 0 && index < children.Count ? children[index] : null;

        public void AddChild(Asn1Node node) => children.Add(node);

        /// <summary>Decodes one whole element; false when the bytes are not DER.</summary>
        public bool LoadData(byte[] data)
        {
            List<Asn1Node> nodes = data == null ? null : Decode(data);
            if (nodes == null || nodes.Count != 1)
                return false;
            Tag = nodes[0].Tag;
            Data = nodes[0].Data;
            children.Clear();
            children.AddRange(nodes[0].children);
            return true;
        }

        public byte[] Encode()
        {
            byte[] content = Data ?? new byte[0];
            if (children.Count > 0)
            {
                var inner = new MemoryStream();
                foreach (Asn1Node child in children)
                {
                    byte[] bytes = child.Encode();
                    inner.Write(bytes, 0, bytes.Length);
                }
                content = inner.ToArray();
            }
            var output = new MemoryStream();
            output.WriteByte(Tag);
            if (content.Length < 0x80)
                output.WriteByte((byte)content.Length);
            else
            {
                var length = new List<byte>();
                for (int n = content.Length; n > 0; n >>= 8)
                    length.Insert(0, (byte)n);
                output.WriteByte((byte)(0x80 | length.Count));
                output.Write(length.ToArray(), 0, length.Count);
            }
            output.Write(content, 0, content.Length);
            return output.ToArray();
        }

        /// <summary>The elements that fill the bytes exactly, or null when they are not DER.</summary>
        static List<Asn1Node> Decode(byte[] data)
        {
            var nodes = new List<Asn1Node>();
            int position = 0;
            while (position < data.Length)
            {
                if (data.Length - position < 2 || (data[position] & 0x1F) == 0x1F)
                    return null;
                var node = new Asn1Node { Tag = data[position] };
                int length = data[position + 1];
                position += 2;
                if (length >= 0x80)
                {
                    int count = length & 0x7F;
                    if (count == 0 || count > 3 || data.Length - position < count || data[position] == 0)
                        return null;
                    length = 0;
                    for (int i = 0; i < count; i++)
                        length = (length << 8) | data[position++];
                    if (length < 0x80)
                        return null;
                }
                if (data.Length - position < length)
                    return null;
                node.Data = new byte[length];
                Array.Copy(data, position, node.Data, 0, length);
                position += length;
                bool constructed = (node.Tag & 0x20) != 0;
                List<Asn1Node> inner = length > 0 && (constructed || node.Tag == 0x04) ? Decode(node.Data) : null;
                if (inner != null)
                    node.children.AddRange(inner);
                else if (constructed && length > 0)
                    return null;
                nodes.Add(node);
            }
            return nodes;
        }
    }

    public static class Asn1Util
    {
        public static string ToHexString(byte[] bytes) =>
            BitConverter.ToString(bytes ?? new byte[0]).Replace("-", "");

        public static byte[] StringToBytes(string text) => Encoding.ASCII.GetBytes(text);
    }

    public class Oid
    {
        /// <summary>The content octets of a dotted object identifier.</summary>
        public byte[] Encode(string oid)
        {
            string[] parts = oid.Split('.');
            var arcs = new List<ulong> { ulong.Parse(parts[0]) * 40 + ulong.Parse(parts[1]) };
            for (int i = 2; i < parts.Length; i++)
                arcs.Add(ulong.Parse(parts[i]));
            var output = new List<byte>();
            foreach (ulong arc in arcs)
            {
                var base128 = new List<byte> { (byte)(arc & 0x7F) };
                for (ulong rest = arc >> 7; rest > 0; rest >>= 7)
                    base128.Insert(0, (byte)(0x80 | (rest & 0x7F)));
                output.AddRange(base128);
            }
            return output.ToArray();
        }
    }
}
