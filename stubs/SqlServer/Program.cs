// Stands in for SQL Server (stubs/SqlServer): a TDS server on 127.0.0.1:$CRM_SQLSERVER_PORT (default 11433) for
// Mono's System.Data.SqlClient. It runs each statement on the stubs/crm MariaDB server (127.0.0.1:$CRM_DB_PORT) in the
// login's database: SQL logins are MariaDB accounts; a Windows (integrated, NTLM) login DOMAIN\user is the MariaDB
// account named DOMAIN\user with the password NTLM_USER_FILE gives it.
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        static void Main()
        {
            int port = int.Parse(Environment.GetEnvironmentVariable("CRM_SQLSERVER_PORT") ?? "11433");
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }
    }

    /// <summary>One client connection: pre-login, login, then batches and RPCs.</summary>
    class Session
    {
        const byte Tabular = 0x04;
        readonly TcpClient client;
        TdsStream tds;
        OdbcConnection db;
        Ntlm ntlm;
        string database, appName;
        int packetSize;

        public Session(TcpClient client) { this.client = client; }

        public void Run()
        {
            try
            {
                using (client)
                {
                    tds = new TdsStream(client.GetStream());
                    byte type, status;
                    byte[] message;
                    while ((message = tds.Read(out type, out status)) != null)
                    {
                        // The RESETCONNECTION status bit of a pooled connection needs nothing here.
                        switch (type)
                        {
                            case 0x12: PreLogin(); break;
                            case 0x10: Login(message); break;
                            case 0x11: SspiMessage(message); break;
                            case 0x01: Batch(message); break;
                            case 0x03: Rpc(message); break;
                            // An attention is acknowledged at once with DONE and the attention
                            // bit. Each batch runs to its end before the next message is read, so
                            // here there is nothing to cancel, unlike SQL Server, which first
                            // stops the running request.
                            case 0x06:
                                var attention = new TokenWriter();
                                attention.Done(TokenWriter.DONE, TokenWriter.DoneAttention, 0, 0);
                                tds.Write(Tabular, attention.ToArray());
                                break;
                            default: return;
                        }
                        if (db == null && ntlm == null && type != 0x12) return;   // login refused
                    }
                }
            }
            catch (Exception e) { Console.Error.WriteLine(e); }
            finally { if (db != null) db.Dispose(); }
        }

        void PreLogin()
        {
            // VERSION, ENCRYPTION = 2 (not supported: no TLS), INSTOPT, THREADID, MARS off.
            var options = new[] { new byte[] { 13, 0, 0x0F, 0xA0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
            var reply = new List<byte>();
            int offset = options.Length * 5 + 1;
            for (int i = 0; i < options.Length; i++)
            {
                reply.AddRange(new byte[] { (byte)i, (byte)(offset >> 8), (byte)offset, 0, (byte)options[i].Length });
                offset += options[i].Length;
            }
            reply.Add(0xFF);
            foreach (byte[] o in options) reply.AddRange(o);
            tds.Write(Tabular, reply.ToArray());
        }

        static int UShort(byte[] m, int offset) { return m[offset] | (m[offset + 1] << 8); }

        static string LoginString(byte[] m, int field) { return Encoding.Unicode.GetString(m, UShort(m, field), UShort(m, field + 2) * 2); }

        void Login(byte[] m)
        {
            packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(m, 8)));
            appName = LoginString(m, 48);
            database = LoginString(m, 68);
            if ((m[25] & 0x80) != 0)    // integrated security: SSPI data follows
            {
                int length = UShort(m, 80);
                if (length == 0xFFFF) length = BitConverter.ToInt32(m, 90);
                byte[] token = new byte[length];
                Array.Copy(m, UShort(m, 78), token, 0, length);
                ntlm = new Ntlm();
                var reply = new TokenWriter();
                reply.SspiToken(ntlm.Challenge(token));
                tds.Write(Tabular, reply.ToArray());
                return;
            }
            byte[] password = new byte[UShort(m, 46) * 2];
            Array.Copy(m, UShort(m, 44), password, 0, password.Length);
            for (int i = 0; i < password.Length; i++)
            {
                int b = password[i] ^ 0xA5;
                password[i] = (byte)((b << 4) | (b >> 4));
            }
            FinishLogin(LoginString(m, 40), Encoding.Unicode.GetString(password));
        }

        void SspiMessage(byte[] token)
        {
            string login, password;
            Ntlm pending = ntlm;
            ntlm = null;
            if (pending != null && pending.Authenticate(token, out login, out password))
                FinishLogin(login, password);
            else
                FinishLogin(pending == null ? "" : pending.User, null);
        }

        static string OdbcValue(string s) { return "{" + s.Replace("}", "}}") + "}"; }

        void FinishLogin(string login, string password)
        {
            var reply = new TokenWriter();
            try
            {
                if (password == null) throw new UnauthorizedAccessException();
                // TCP, not the socket: over the socket MariaDB's unix_socket login would let any password in for
                // 'root', this process's Unix user. OPTION=2 (found rows): an UPDATE counts the rows it matched, as SQL Server does.
                string port = Environment.GetEnvironmentVariable("CRM_DB_PORT") ?? "13306";
                db = new OdbcConnection("Driver={MariaDB Unicode};SERVER=127.0.0.1;PORT=" + port + ";OPTION=2;UID=" + OdbcValue(login) +
                                        ";PWD=" + OdbcValue(password) + (database.Length > 0 ? ";DATABASE=" + OdbcValue(database) : ""));
                db.Open();
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("login '" + login + "' refused: " + e.Message);
                if (db != null) db.Dispose();
                db = null;
                reply.Error(18456, 14, "Login failed for user '" + login + "'.");
                reply.Done(TokenWriter.DONE, TokenWriter.DoneError, 0, 0);
                tds.Write(Tabular, reply.ToArray());
                return;
            }
            reply.EnvChange(1, database, "master");
            reply.EnvCollation();
            reply.LoginAck();
            reply.EnvChange(4, packetSize.ToString(), tds.PacketSize.ToString());
            reply.Done(TokenWriter.DONE, 0, 0, 0);
            tds.Write(Tabular, reply.ToArray());
            tds.PacketSize = packetSize;
        }

        /// <summary>Skips ALL_HEADERS (TDS 7.2+): its first DWORD is its total length.</summary>
        static int Headers(byte[] m) { return BitConverter.ToInt32(m, 0); }

        void Batch(byte[] m)
        {
            int start = Headers(m);
            var reply = new TokenWriter();
            new Batch(db, appName, reply, false).Run(Encoding.Unicode.GetString(m, start, m.Length - start), new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase));
            tds.Write(Tabular, reply.ToArray());
        }

        void Rpc(byte[] m)
        {
            int p = Headers(m);
            int nameLength = UShort(m, p); p += 2;
            string procedure = "sp_executesql";
            // Of the TDS procedure ids, only 10 (sp_executesql) is run. Any other id becomes the
            // name '#id' and gets error 2812 below, unlike SQL Server, which also runs sp_prepare,
            // sp_execute, the cursor procedures and stored procedures by name.
            if (nameLength == 0xFFFF) { if (UShort(m, p) != 10) procedure = "#" + UShort(m, p); p += 2; }
            else { procedure = Encoding.Unicode.GetString(m, p, nameLength * 2); p += nameLength * 2; }
            p += 2;     // option flags
            var values = new List<object>();
            var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            string missing = null;
            while (p < m.Length)
            {
                string name = Encoding.Unicode.GetString(m, p + 1, m[p] * 2); p += 1 + m[p] * 2;
                // Only the default-value flag (0x02) is read; the by-reference (output) flag is
                // ignored. So no output parameter value goes back, where SQL Server would return
                // one.
                bool byDefault = (m[p++] & 0x02) != 0;
                object value = ReadValue(m, ref p);
                if (byDefault && missing == null && name.Length > 0) missing = name;
                if (name.Length == 0 || values.Count < 2) values.Add(value);
                else parameters[name] = value;
            }
            var reply = new TokenWriter();
            if (!string.Equals(procedure, "sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0 || !(values[0] is string))
                reply.Error(2812, 16, "Could not find stored procedure '" + procedure + "'.");
            else if (missing != null)
                reply.Error(8178, 16, "The parameterized query '(" + (values.Count > 1 ? values[1] : "") + ")" + values[0] +
                                      "' expects the parameter '" + missing + "', which was not supplied.");
            else
            {
                new Batch(db, appName, reply, true).Run((string)values[0], parameters);
                // The return status is always 0 and no RETURNVALUE tokens follow, whatever the
                // statement did.
                reply.ReturnStatus(0);
                reply.Done(TokenWriter.DONEPROC, 0, 0xE0, 0);
                tds.Write(Tabular, reply.ToArray());
                return;
            }
            reply.Done(TokenWriter.DONEPROC, TokenWriter.DoneError, 0xE0, 0);
            tds.Write(Tabular, reply.ToArray());
        }

        /// <summary>One RPC parameter value: TYPE_INFO, then the value (DBNull for NULL).</summary>
        static object ReadValue(byte[] m, ref int p)
        {
            byte type = m[p++];
            switch (type)
            {
                case 0x26: case 0x68: case 0x6F: case 0x6D:     // INTN, BITN, DATETIMEN, FLTN
                    {
                        p++;
                        int length = m[p++];
                        int at = p;
                        p += length;
                        if (length == 0) return DBNull.Value;
                        if (type == 0x68) return m[at] != 0;
                        if (type == 0x6F) return TokenWriter.DecodeDateTime(m, at);
                        if (type == 0x6D) return length == 8 ? BitConverter.ToDouble(m, at) : BitConverter.ToSingle(m, at);
                        return length == 1 ? m[at] : length == 2 ? BitConverter.ToInt16(m, at) : length == 4 ? BitConverter.ToInt32(m, at) : (object)BitConverter.ToInt64(m, at);
                    }
                case 0xE7: case 0xA7: case 0xA5:                // NVARCHAR, BIGVARCHAR, BIGVARBINARY
                    {
                        bool max = UShort(m, p) == 0xFFFF;
                        p += type == 0xA5 ? 2 : 7;              // max length, collation
                        byte[] data;
                        if (!max)
                        {
                            int length = UShort(m, p); p += 2;
                            if (length == 0xFFFF) return DBNull.Value;
                            data = new byte[length];
                            Array.Copy(m, p, data, 0, length); p += length;
                        }
                        else
                        {
                            ulong total = BitConverter.ToUInt64(m, p); p += 8;
                            if (total == ulong.MaxValue) return DBNull.Value;
                            var chunks = new List<byte>();
                            for (int length; (length = BitConverter.ToInt32(m, p)) > 0; p += length)
                            {
                                p += 4;
                                for (int i = 0; i < length; i++) chunks.Add(m[p + i]);
                            }
                            p += 4;
                            data = chunks.ToArray();
                        }
                        if (type == 0xA5) return data;
                        return type == 0xE7 ? Encoding.Unicode.GetString(data) : Encoding.GetEncoding(1252).GetString(data);
                    }
                default:
                    // Any other parameter type (decimal, uniqueidentifier, date, time, and so on)
                    // throws here and ends the whole session through the catch in Run, unlike SQL
                    // Server, which accepts every TDS type.
                    throw new NotSupportedException("TDS type 0x" + type.ToString("X2") + " in an RPC parameter");
            }
        }
    }
}
