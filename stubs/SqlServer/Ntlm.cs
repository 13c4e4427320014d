// Stands in for SQL Server's Windows (integrated) login: the accepting side of NTLM, raw or inside SPNEGO, as
// gss-ntlmssp sends it from Mono's SqlClient. The accounts are those of NTLM_USER_FILE ("DOMAIN:USER:PASSWORD" lines);
// the NTLMv2 response is checked against the password found there.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace SqlServerStandIn
{
    class Ntlm
    {
        static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");
        readonly byte[] challenge = new byte[8];
        public string User = "";

        static int Find(byte[] token)
        {
            for (int i = 0; i + Signature.Length <= token.Length; i++)
                if (Signature.Select((b, j) => token[i + j] == b).All(x => x)) return i;
            throw new InvalidDataException("no NTLM message in the SSPI data");
        }

        static byte[] Der(byte tag, byte[] content)
        {
            var ms = new MemoryStream();
            ms.WriteByte(tag);
            int n = content.Length;
            if (n < 0x80) ms.WriteByte((byte)n);
            else if (n < 0x100) { ms.WriteByte(0x81); ms.WriteByte((byte)n); }
            else { ms.WriteByte(0x82); ms.WriteByte((byte)(n >> 8)); ms.WriteByte((byte)n); }
            ms.Write(content, 0, n);
            return ms.ToArray();
        }

        static void AvPair(BinaryWriter w, ushort id, byte[] value) { w.Write(id); w.Write((ushort)value.Length); w.Write(value); }

        /// <summary>The CHALLENGE for the client's NEGOTIATE, wrapped in a SPNEGO reply when the client used SPNEGO.</summary>
        public byte[] Challenge(byte[] token)
        {
            int at = Find(token);
            uint flags = BitConverter.ToUInt32(token, at + 12);
            new RNGCryptoServiceProvider().GetBytes(challenge);
            // The domain offered is the first account line's domain, or WORKGROUP when there is
            // none, and the host name is fixed, whereas a Windows server names its own domain and
            // computer.
            string domain = (Accounts().FirstOrDefault() ?? new[] { "WORKGROUP" })[0];
            byte[] target = Encoding.Unicode.GetBytes(domain), host = Encoding.Unicode.GetBytes("SQLSTANDIN");
            var info = new MemoryStream();
            var iw = new BinaryWriter(info);
            AvPair(iw, 2, target); AvPair(iw, 1, host); AvPair(iw, 4, target); AvPair(iw, 3, host);
            AvPair(iw, 7, BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc()));
            AvPair(iw, 0, new byte[0]);
            // Answer with what the client asked for (signing, sealing, 128/56 bit, key exchange, version) and
            // always Unicode, NTLM, target info, domain target.
            flags = (flags & 0xE2088030u) | 0x00810205u;
            var ms = new MemoryStream();
            var w = new BinaryWriter(ms);
            w.Write(Signature); w.Write(2);
            w.Write((ushort)target.Length); w.Write((ushort)target.Length); w.Write(56);
            w.Write(flags); w.Write(challenge); w.Write(0L);
            w.Write((ushort)info.Length); w.Write((ushort)info.Length); w.Write(56 + target.Length);
            w.Write(new byte[] { 6, 1, 0xB1, 0x1D, 0, 0, 0, 15 });
            w.Write(target); w.Write(info.ToArray());
            byte[] message = ms.ToArray();
            if (at == 0) return message;
            // NegTokenResp: accept-incomplete, NTLM mechanism, the challenge as response token.
            byte[] ntlmOid = { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A };
            byte[] body = new byte[] { 0xA0, 0x03, 0x0A, 0x01, 0x01 }.Concat(Der(0xA1, ntlmOid)).Concat(Der(0xA2, Der(0x04, message))).ToArray();
            return Der(0xA1, Der(0x30, body));
        }

        static string[][] Accounts()
        {
            string file = Environment.GetEnvironmentVariable("NTLM_USER_FILE");
            if (string.IsNullOrEmpty(file) || !File.Exists(file)) return new string[0][];
            return File.ReadAllLines(file).Select(l => l.Split(new[] { ':' }, 3)).Where(a => a.Length == 3).ToArray();
        }

        /// <summary>Checks the AUTHENTICATE message; login is DOMAIN\user, password the account's in NTLM_USER_FILE.</summary>
        public bool Authenticate(byte[] token, out string login, out string password)
        {
            login = password = null;
            byte[] m = token.Skip(Find(token)).ToArray();
            Func<int, byte[]> field = f => m.Skip(BitConverter.ToInt32(m, f + 4)).Take(BitConverter.ToUInt16(m, f)).ToArray();
            Encoding text = (BitConverter.ToUInt32(m, 60) & 1) != 0 ? Encoding.Unicode : Encoding.ASCII;
            byte[] response = field(20);
            string domain = text.GetString(field(28));
            string user = text.GetString(field(36));
            User = login = domain + "\\" + user;
            string[] account = Accounts().FirstOrDefault(a => a[1].Equals(user, StringComparison.OrdinalIgnoreCase) &&
                                                              (a[0].Length == 0 || a[0].Equals(domain, StringComparison.OrdinalIgnoreCase)));
            // Only NTLMv2 responses are accepted here, whereas a Windows server may also accept
            // NTLMv1 or LM responses, depending on its LmCompatibilityLevel setting.
            if (account == null || response.Length <= 24) return false;     // unknown account, or not NTLMv2
            // NTLMv2: HMAC-MD5 keyed by NTOWFv2 over the server challenge and the client's blob.
            byte[] ntowf = new HMACMD5(Md4(Encoding.Unicode.GetBytes(account[2]))).ComputeHash(Encoding.Unicode.GetBytes(user.ToUpperInvariant() + domain));
            byte[] proof = new HMACMD5(ntowf).ComputeHash(challenge.Concat(response.Skip(16)).ToArray());
            if (!proof.SequenceEqual(response.Take(16))) return false;
            password = account[2];
            return true;
        }

        static uint Rol(uint x, int s) { return (x << s) | (x >> (32 - s)); }

        /// <summary>MD4 (RFC 1320), the NT hash of a password; .NET has none.</summary>
        static byte[] Md4(byte[] input)
        {
            int length = (input.Length + 8) / 64 * 64 + 64;
            byte[] m = new byte[length];
            input.CopyTo(m, 0);
            m[input.Length] = 0x80;
            BitConverter.GetBytes(input.Length * 8L).CopyTo(m, length - 8);
            uint[] h = { 0x67452301, 0xEFCDAB89, 0x98BADCFE, 0x10325476 };
            int[] order3 = { 0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15 };
            int[][] shifts = { new[] { 3, 7, 11, 19 }, new[] { 3, 5, 9, 13 }, new[] { 3, 9, 11, 15 } };
            var x = new uint[16];
            for (int o = 0; o < length; o += 64)
            {
                for (int i = 0; i < 16; i++) x[i] = BitConverter.ToUInt32(m, o + 4 * i);
                uint a = h[0], b = h[1], c = h[2], d = h[3];
                for (int round = 0; round < 3; round++)
                    for (int i = 0; i < 16; i++)
                    {
                        uint f = round == 0 ? (b & c) | (~b & d) : round == 1 ? (b & c) | (b & d) | (c & d) : b ^ c ^ d;
                        uint k = round == 0 ? x[i] : round == 1 ? x[i % 4 * 4 + i / 4] + 0x5A827999 : x[order3[i]] + 0x6ED9EBA1;
                        uint t = Rol(a + f + k, shifts[round][i % 4]);
                        a = d; d = c; c = b; b = t;
                    }
                h[0] += a; h[1] += b; h[2] += c; h[3] += d;
            }
            return h.SelectMany(BitConverter.GetBytes).ToArray();
        }
    }
}
