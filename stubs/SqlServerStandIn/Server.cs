// SQL Server stand-in. A plain replacement for the SQL Server that SnapshotMaker talks to, for
// machines that have none. It is no database: it speaks just enough of the TDS protocol for
// System.Data.SqlClient to log in (PRELOGIN without encryption, LOGIN7 with any login) and to run
// sp_help and sp_helptext with @objname as RPC requests, and it answers them from a catalog file.
// No SQL batches, no other procedures, no TLS.
//
// The catalog is XML: <Catalog> holds one <Object Owner=".." Name=".." Type=".."> for each object,
// Type as sp_help reports it ('user table', 'view', 'stored procedure', ...). A table's children
// are sp_help's rows, named after their result set, with sp_help's column names as attributes:
// <Column>, <Identity>, <RowGuidCol>, <Filegroup>, <Index> and <Constraint>. Any other object holds
// its <Text>.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace SqlServerStandIn
{
    public class Server
    {
        // The result sets of sp_help on a table, after set 0: the catalog element that gives the
        // rows, then the columns. Without rows, Identity and RowGuidCol get sp_help's text and the
        // index and constraint sets are left out.
        static readonly string[][] TableSets =
        {
            new[] { "Column", "Column_name", "Type", "Length", "Prec", "Scale", "Nullable" },
            new[] { "Identity", "Identity", "Seed", "Increment" },
            new[] { "RowGuidCol", "RowGuidCol" },
            new[] { "Filegroup", "Data_located_on_filegroup" },
            new[] { "Index", "index_name", "index_description", "index_keys" },
            new[] { "Constraint", "constraint_type", "constraint_name", "delete_action", "update_action", "status_enabled", "status_for_replication", "constraint_keys" },
        };

        // SQL_Latin1_General_CP1_CI_AS
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

        readonly XElement catalog;
        readonly TcpListener listener;

        public Server(string catalogPath, int port)
        {
            catalog = XElement.Load(catalogPath);
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        public int Port
        {
            get { return ((IPEndPoint)listener.LocalEndpoint).Port; }
        }

        public static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: SqlServerStandIn <catalog.xml> [port, 14330 by default]");
                Environment.Exit(2);
            }
            Server server = new Server(args[0], args.Length > 1 ? int.Parse(args[1]) : 14330);
            server.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," + server.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Stop();
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException)
            {
                // Stop closes the listener.
            }
        }

        void Serve(TcpClient client)
        {
            string database = "";
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                try
                {
                    byte type;
                    byte[] message;
                    while ((message = ReadMessage(stream, out type)) != null)
                    {
                        BinaryWriter reply = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                        if (type == 0x12)
                            PreLogin(reply);
                        else if (type == 0x10)
                            database = Login(message, reply);
                        else if (type == 0x03)
                            Rpc(message, database, reply);
                        else
                            return;
                        Send(stream, ((MemoryStream)reply.BaseStream).ToArray());
                    }
                }
                catch (IOException)
                {
                    // The client went away.
                }
            }
        }

        // A message is one or more packets: an 8-byte header, the last packet's status has bit 0.
        static byte[] ReadMessage(Stream stream, out byte type)
        {
            MemoryStream message = new MemoryStream();
            byte[] header = new byte[8];
            type = 0;
            do
            {
                if (!ReadFully(stream, header))
                    return null;
                type = header[0];
                byte[] body = new byte[(header[2] << 8 | header[3]) - 8];
                if (!ReadFully(stream, body))
                    return null;
                message.Write(body, 0, body.Length);
            } while ((header[1] & 1) == 0);
            return message.ToArray();
        }

        static bool ReadFully(Stream stream, byte[] buffer)
        {
            int read = 0;
            while (read < buffer.Length)
            {
                int count = stream.Read(buffer, read, buffer.Length - read);
                if (count == 0)
                    return false;
                read += count;
            }
            return true;
        }

        // Replies go out as tabular result packets of at most 4096 bytes.
        static void Send(Stream stream, byte[] data)
        {
            int offset = 0;
            byte packetId = 1;
            do
            {
                int count = Math.Min(4088, data.Length - offset);
                int length = count + 8;
                byte last = (byte)(offset + count == data.Length ? 1 : 0);
                stream.Write(new byte[] { 0x04, last, (byte)(length >> 8), (byte)length, 0, 0, packetId++, 0 }, 0, 8);
                stream.Write(data, offset, count);
                offset += count;
            } while (offset < data.Length);
            stream.Flush();
        }

        // Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, each as token, offset, length.
        static void PreLogin(BinaryWriter reply)
        {
            reply.Write(new byte[]
            {
                0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF,
                11, 0, 0, 0, 0, 0, 2, 0, 0,
            });
        }

        static string Login(byte[] message, BinaryWriter reply)
        {
            string database = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2);

            byte[] change = Concat(new byte[] { 1, (byte)database.Length }, Encoding.Unicode.GetBytes(database), new byte[] { 0 });
            WriteToken(reply, 0xE3, change);
            WriteToken(reply, 0xE3, Concat(new byte[] { 7, 5 }, Collation, new byte[] { 0 }));

            // LOGINACK: interface, the TDS version that the client asked for, in network order,
            // program name and version.
            const string program = "SqlServerStandIn";
            byte[] ack = Concat(new byte[] { 1, message[7], message[6], message[5], message[4], (byte)program.Length },
                                Encoding.Unicode.GetBytes(program), new byte[] { 11, 0, 0, 0 });
            WriteToken(reply, 0xAD, ack);
            WriteDone(reply, 0xFD, 0, 0);
            return database;
        }

        void Rpc(byte[] message, string database, BinaryWriter reply)
        {
            BinaryReader reader = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
            reader.BaseStream.Position = reader.ReadInt32();
            string procedure = ReadString(reader, reader.ReadUInt16());
            reader.ReadUInt16();

            string objectName = null;
            while (reader.BaseStream.Position < message.Length)
            {
                string name = ReadString(reader, reader.ReadByte());
                reader.ReadByte();
                if (reader.ReadByte() != 0xE7)
                    break;
                bool plp = reader.ReadUInt16() == 0xFFFF;
                reader.ReadBytes(5);
                string value = plp ? ReadPlp(reader) : ReadString(reader, reader.ReadUInt16() / 2);
                if (string.Equals(name, "@objname", StringComparison.OrdinalIgnoreCase))
                    objectName = value;
            }

            XElement item = catalog.Elements("Object").FirstOrDefault(o =>
                string.Equals(string.Format("[{0}].[{1}]", (string)o.Attribute("Owner"), (string)o.Attribute("Name")), objectName, StringComparison.OrdinalIgnoreCase));

            if (item == null || (procedure != "sp_help" && procedure != "sp_helptext"))
            {
                WriteError(reply, procedure, string.Format("The object '{0}' does not exist in database '{1}' or is invalid for this operation.", objectName, database));
                return;
            }

            if (procedure == "sp_helptext")
            {
                WriteSet(reply, new[] { "Text" }, SplitText((string)item.Element("Text") ?? "").Select(line => new[] { line }).ToArray());
            }
            else
            {
                WriteSet(reply, new[] { "Type" }, new[] { new[] { (string)item.Attribute("Type") } });
                if ((string)item.Attribute("Type") == "user table")
                {
                    for (int i = 0; i < TableSets.Length; i++)
                    {
                        string[] columns = TableSets[i].Skip(1).ToArray();
                        string[][] rows = item.Elements(TableSets[i][0])
                            .Select(row => columns.Select(column => (string)row.Attribute(column)).ToArray()).ToArray();
                        if (rows.Length == 0 && i == 1)
                            rows = new[] { new[] { "No identity column defined.", null, null } };
                        if (rows.Length == 0 && i == 2)
                            rows = new[] { new[] { "No rowguidcol column defined." } };
                        if (rows.Length > 0 || i < 4)
                            WriteSet(reply, columns, rows);
                    }
                }
            }
            WriteDone(reply, 0xFE, 0, 0);
        }

        // sp_helptext gives a row for each line, and splits lines longer than 255 characters.
        static string[] SplitText(string text)
        {
            var rows = new System.Collections.Generic.List<string>();
            int start = 0;
            while (start < text.Length)
            {
                int end = text.IndexOf('\n', start, Math.Min(255, text.Length - start));
                int length = end < 0 ? Math.Min(255, text.Length - start) : end - start + 1;
                rows.Add(text.Substring(start, length));
                start += length;
            }
            return rows.ToArray();
        }

        static string ReadString(BinaryReader reader, int length)
        {
            return Encoding.Unicode.GetString(reader.ReadBytes(length * 2));
        }

        // A partially length-prefixed value: a total length, then chunks until an empty one.
        static string ReadPlp(BinaryReader reader)
        {
            if (reader.ReadUInt64() == ulong.MaxValue)
                return null;
            MemoryStream value = new MemoryStream();
            for (int length = reader.ReadInt32(); length > 0; length = reader.ReadInt32())
                value.Write(reader.ReadBytes(length), 0, length);
            return Encoding.Unicode.GetString(value.ToArray());
        }

        // A result set of NVARCHAR(4000) columns, closed by DONEINPROC with its row count.
        static void WriteSet(BinaryWriter reply, string[] columns, string[][] rows)
        {
            reply.Write((byte)0x81);
            reply.Write((ushort)columns.Length);
            foreach (string column in columns)
            {
                reply.Write(0);
                reply.Write((ushort)1);
                reply.Write((byte)0xE7);
                reply.Write((ushort)8000);
                reply.Write(Collation);
                reply.Write((byte)column.Length);
                reply.Write(column.ToCharArray());
            }
            foreach (string[] row in rows)
            {
                reply.Write((byte)0xD1);
                foreach (string value in row)
                {
                    reply.Write((ushort)(value == null ? 0xFFFF : value.Length * 2));
                    if (value != null)
                        reply.Write(value.ToCharArray());
                }
            }
            WriteDone(reply, 0xFF, 0x11, rows.Length);
        }

        // SQL Server's error 15009, class 16, and the procedure's end with its error flag.
        static void WriteError(BinaryWriter reply, string procedure, string text)
        {
            byte[] error = Concat(BitConverter.GetBytes(15009), new byte[] { 1, 16 }, BitConverter.GetBytes((ushort)text.Length), Encoding.Unicode.GetBytes(text),
                                  new byte[] { 0, (byte)procedure.Length }, Encoding.Unicode.GetBytes(procedure), BitConverter.GetBytes(1));
            WriteToken(reply, 0xAA, error);
            WriteDone(reply, 0xFE, 0x02, 0);
        }

        static void WriteToken(BinaryWriter reply, byte token, byte[] data)
        {
            reply.Write(token);
            reply.Write((ushort)data.Length);
            reply.Write(data);
        }

        static void WriteDone(BinaryWriter reply, byte token, ushort status, long rows)
        {
            reply.Write(token);
            reply.Write(status);
            reply.Write((ushort)0);
            reply.Write(rows);
        }

        static byte[] Concat(params byte[][] parts)
        {
            return parts.SelectMany(part => part).ToArray();
        }
    }
}
