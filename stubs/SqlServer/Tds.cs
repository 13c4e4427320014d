// Stands in for SQL Server (stubs/SqlServer): TDS packets and the tokens Mono's System.Data.SqlClient reads.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>Reads and writes whole TDS messages, split into packets of PacketSize bytes.</summary>
    class TdsStream
    {
        readonly Stream stream;
        public int PacketSize = 4096;

        public TdsStream(Stream stream) { this.stream = stream; }

        /// <summary>The next message's payload (null at end of stream); type and status from its first packet.</summary>
        public byte[] Read(out byte type, out byte status)
        {
            var message = new MemoryStream();
            type = 0; status = 0;
            for (bool first = true; ; first = false)
            {
                byte[] header = ReadExact(8);
                if (header == null) return null;
                if (first) { type = header[0]; status = header[1]; }
                byte[] body = ReadExact(((header[2] << 8) | header[3]) - 8);
                if (body == null) return null;
                message.Write(body, 0, body.Length);
                if ((header[1] & 1) != 0) return message.ToArray();
            }
        }

        byte[] ReadExact(int count)
        {
            var buffer = new byte[count];
            for (int done = 0; done < count; )
            {
                int n = stream.Read(buffer, done, count - done);
                if (n <= 0) return null;
                done += n;
            }
            return buffer;
        }

        public void Write(byte type, byte[] data)
        {
            int max = PacketSize - 8, offset = 0;
            byte packetId = 1;
            do
            {
                int n = Math.Min(max, data.Length - offset);
                bool last = offset + n == data.Length;
                // The SPID bytes (4 and 5) and the window byte are always 0, where SQL Server puts
                // its session id in the SPID field.
                stream.Write(new byte[] { type, (byte)(last ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, packetId++, 0 }, 0, 8);
                stream.Write(data, offset, n);
                offset += n;
            } while (offset < data.Length);
            stream.Flush();
        }
    }

    enum ColumnKind { Int, Bit, DateTime, Float, NVarChar, VarBinary }

    /// <summary>A result column as COLMETADATA describes it.</summary>
    class Column
    {
        public string Name;
        public ColumnKind Kind;
        public int Size;        // byte size of Int (1, 2, 4, 8)
        public bool Max;        // nvarchar(max) / varbinary(max), sent as PLP
        public bool Nullable;
    }

    /// <summary>Builds a tabular response (token stream).</summary>
    class TokenWriter
    {
        public const byte DONE = 0xFD, DONEPROC = 0xFE, DONEINPROC = 0xFF;
        public const ushort DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttention = 0x20;
        // SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case/accent/kana/width flags, sort id 52.
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        static readonly DateTime Epoch = new DateTime(1900, 1, 1);

        readonly MemoryStream buffer = new MemoryStream();
        readonly BinaryWriter w;

        public TokenWriter() { w = new BinaryWriter(buffer); }

        public int Length { get { return (int)buffer.Length; } }
        public byte[] ToArray() { return buffer.ToArray(); }

        static byte[] Ucs2(string s) { return Encoding.Unicode.GetBytes(s); }

        static void BVarChar(BinaryWriter b, string s) { b.Write((byte)s.Length); b.Write(Ucs2(s)); }

        /// <summary>A token with a USHORT length before its body.</summary>
        void Token(byte type, Action<BinaryWriter> body)
        {
            var ms = new MemoryStream();
            body(new BinaryWriter(ms));
            w.Write(type);
            w.Write((ushort)ms.Length);
            ms.WriteTo(buffer);
        }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            Token(0xE3, b => { b.Write(type); BVarChar(b, newValue); BVarChar(b, oldValue); });
        }

        public void EnvCollation()
        {
            Token(0xE3, b => { b.Write((byte)7); b.Write((byte)Collation.Length); b.Write(Collation); b.Write((byte)0); });
        }

        public void LoginAck()
        {
            // Interface T-SQL, TDS 7.4 (bytes high first), program name, version 13.0.
            Token(0xAD, b => { b.Write((byte)1); b.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(b, "SqlServer stand-in"); b.Write(new byte[] { 13, 0, 0, 0 }); });
        }

        public void Error(int number, byte severity, string message)
        {
            Token(0xAA, b =>
            {
                b.Write(number); b.Write((byte)1); b.Write(severity);
                b.Write((ushort)message.Length); b.Write(Ucs2(message));
                BVarChar(b, "127.0.0.1"); BVarChar(b, ""); b.Write(1);
            });
        }

        public void SspiToken(byte[] data) { w.Write((byte)0xED); w.Write((ushort)data.Length); w.Write(data); }

        public void ReturnStatus(int value) { w.Write((byte)0x79); w.Write(value); }

        public void Done(byte token, ushort status, ushort command, long rows)
        {
            w.Write(token); w.Write(status); w.Write(command); w.Write(rows);
        }

        public void ColMetadata(IList<Column> columns)
        {
            w.Write((byte)0x81);
            w.Write((ushort)columns.Count);
            foreach (Column c in columns)
            {
                w.Write(0);                                 // user type
                w.Write((ushort)(c.Nullable ? 1 : 0));      // flags
                // As SQL Server does, a NOT NULL column of a fixed-size type goes as that type (INT4, BIT, ...),
                // a nullable one as the N type with its size (INTN, BITN, ...): the client reads them so.
                bool n = c.Nullable;
                switch (c.Kind)
                {
                    case ColumnKind.Int:
                        if (n) { w.Write((byte)0x26); w.Write((byte)c.Size); }
                        else w.Write((byte)(c.Size == 1 ? 0x30 : c.Size == 2 ? 0x34 : c.Size == 4 ? 0x38 : 0x7F));
                        break;
                    case ColumnKind.Bit: if (n) { w.Write((byte)0x68); w.Write((byte)1); } else w.Write((byte)0x32); break;
                    case ColumnKind.DateTime: if (n) { w.Write((byte)0x6F); w.Write((byte)8); } else w.Write((byte)0x3D); break;
                    case ColumnKind.Float: if (n) { w.Write((byte)0x6D); w.Write((byte)8); } else w.Write((byte)0x3E); break;
                    // Every NVARCHAR and VARBINARY column that is not max is declared 8000 bytes
                    // long, whatever its real size, where SQL Server sends the column's declared
                    // length.
                    case ColumnKind.NVarChar: w.Write((byte)0xE7); w.Write((ushort)(c.Max ? 0xFFFF : 8000)); w.Write(Collation); break;
                    case ColumnKind.VarBinary: w.Write((byte)0xA5); w.Write((ushort)(c.Max ? 0xFFFF : 8000)); break;
                }
                BVarChar(w, c.Name);
            }
        }

        public void Row(IList<Column> columns, object[] values)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < columns.Count; i++)
            {
                Column c = columns[i];
                object v = values[i];
                if (c.Kind == ColumnKind.NVarChar || c.Kind == ColumnKind.VarBinary)
                {
                    byte[] data = v == null ? null : v as byte[] ?? Ucs2(Convert.ToString(v));
                    if (c.Max)
                    {
                        if (data == null) { w.Write(ulong.MaxValue); continue; }
                        w.Write((ulong)data.Length);
                        if (data.Length > 0) { w.Write(data.Length); w.Write(data); }
                        w.Write(0);
                    }
                    else if (data == null) w.Write((ushort)0xFFFF);
                    else { w.Write((ushort)data.Length); w.Write(data); }
                    continue;
                }
                if (v == null) { w.Write((byte)0); continue; }
                if (c.Nullable) w.Write((byte)(c.Kind == ColumnKind.Int ? c.Size : c.Kind == ColumnKind.Bit ? 1 : 8));
                switch (c.Kind)
                {
                    case ColumnKind.Int:
                        long n = Convert.ToInt64(v);
                        if (c.Size == 1) w.Write((byte)n); else if (c.Size == 2) w.Write((short)n); else if (c.Size == 4) w.Write((int)n); else w.Write(n);
                        break;
                    case ColumnKind.Bit: w.Write((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
                    case ColumnKind.Float: w.Write(Convert.ToDouble(v)); break;
                    case ColumnKind.DateTime:
                        DateTime d = Convert.ToDateTime(v);
                        w.Write((d.Date - Epoch).Days);
                        w.Write((int)Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond));
                        break;
                }
            }
        }

        /// <summary>A datetime value as TDS sends it: days since 1900 and 1/300 seconds.</summary>
        public static DateTime DecodeDateTime(byte[] data, int offset)
        {
            return Epoch.AddDays(BitConverter.ToInt32(data, offset))
                        .AddTicks((long)Math.Round(BitConverter.ToUInt32(data, offset + 4) * (TimeSpan.TicksPerSecond / 300.0)));
        }
    }
}
