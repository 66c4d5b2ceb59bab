// Stand-in for SQL Server: one client connection, from PRELOGIN to its close.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using Npgsql;

namespace SqlServerStandIn
{
    internal sealed class TdsSession
    {
        private const byte SqlBatch = 0x01, Rpc = 0x03, TabularResult = 0x04, Login7 = 0x10, PreLogin = 0x12;
        private const int PacketSize = 4096;
        // SQL_Latin1_General_CP1_CI_AS: SqlClient encodes VarChar values in its code page, 1252.
        private static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        private static readonly Encoding VarCharEncoding = Encoding.GetEncoding(1252);

        private readonly TcpClient _client;
        private readonly Stream _stream;
        private readonly string _postgres;
        private NpgsqlConnection _database;

        public TdsSession(TcpClient client, string postgres)
        {
            _client = client;
            _stream = client.GetStream();
            _postgres = postgres;
        }

        public void Run()
        {
            try
            {
                byte type;
                byte[] message;
                while ((message = ReadMessage(out type)) != null)
                {
                    switch (type)
                    {
                        case PreLogin: Send(PreLoginResponse()); break;
                        case Login7: Send(Login(message)); break;
                        case Rpc: Send(Call(message)); break;
                        // SQL Server runs a T-SQL batch; this stub runs none and answers every
                        // batch with an error.
                        case SqlBatch: Send(Error(0, 16, "SQL batches are not supported; call a stored procedure.", "", 0x0002, 0xFD)); break;
                    }
                }
            }
            catch (IOException)
            {
                // The client went away.
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
            }
            finally
            {
                _database?.Dispose();
                _client.Close();
            }
        }

        // A message is one or more packets; the last one has the end-of-message status bit.
        private byte[] ReadMessage(out byte type)
        {
            var message = new MemoryStream();
            type = 0;
            byte status;
            do
            {
                byte[] header = ReadExactly(8);
                if (header == null) return null;
                type = header[0];
                status = header[1];
                int length = header[2] << 8 | header[3];
                message.Write(ReadExactly(length - 8) ?? throw new IOException("closed"));
            } while ((status & 0x01) == 0);
            return message.ToArray();
        }

        private byte[] ReadExactly(int count)
        {
            var buffer = new byte[count];
            for (int read = 0; read < count;)
            {
                int n = _stream.Read(buffer, read, count - read);
                if (n == 0) return null;
                read += n;
            }
            return buffer;
        }

        private void Send(byte[] payload)
        {
            int offset = 0;
            byte packetId = 1;
            do
            {
                int length = Math.Min(PacketSize - 8, payload.Length - offset);
                bool last = offset + length == payload.Length;
                var packet = new byte[length + 8];
                packet[0] = TabularResult;
                packet[1] = (byte)(last ? 0x01 : 0x00);
                packet[2] = (byte)(packet.Length >> 8);
                packet[3] = (byte)packet.Length;
                // SQL Server puts its session id in bytes 4 and 5 of each packet it sends; here
                // they stay zero.
                packet[6] = packetId++;
                Array.Copy(payload, offset, packet, 8, length);
                _stream.Write(packet, 0, packet.Length);
                offset += length;
            } while (offset < payload.Length);
        }

        // VERSION, ENCRYPTION (not supported, so nothing is encrypted), INSTOPT, MARS, terminator.
        private static byte[] PreLoginResponse()
        {
            return new byte[]
            {
                0x00, 0x00, 0x15, 0x00, 0x06,
                0x01, 0x00, 0x1B, 0x00, 0x01,
                0x02, 0x00, 0x1C, 0x00, 0x01,
                0x04, 0x00, 0x1D, 0x00, 0x01,
                0xFF,
                0x0B, 0x00, 0x00, 0x00, 0x00, 0x00,
                0x02,
                0x00,
                0x00
            };
        }

        // LOGIN7: user, password and database name the PostgreSQL login. The FeatureExt block is not read.
        private byte[] Login(byte[] login)
        {
            string user = LoginString(login, 40), database = LoginString(login, 68);
            int passwordOffset = BitConverter.ToUInt16(login, 44), passwordLength = BitConverter.ToUInt16(login, 46) * 2;
            var password = new byte[passwordLength];
            for (int i = 0; i < passwordLength; i++)
            {
                int b = login[passwordOffset + i] ^ 0xA5;
                password[i] = (byte)((b << 4 | b >> 4) & 0xFF);
            }
            string[] hostPort = _postgres.Split(':');
            var connectionString = new NpgsqlConnectionStringBuilder
            {
                Host = hostPort[0], Port = int.Parse(hostPort[1]),
                Username = user, Password = Encoding.Unicode.GetString(password), Database = database
            };
            try
            {
                _database = new NpgsqlConnection(connectionString.ConnectionString);
                _database.Open();
            }
            catch (Exception ex) when (ex is PostgresException || ex is NpgsqlException)
            {
                _database = null;
                return Error(18456, 14, "Login failed for user '" + user + "'. " + ex.Message, "", 0x0002, 0xFD);
            }
            var response = new TokenWriter();
            response.EnvChange(1, database, "master");
            response.EnvChangeCollation(Collation);
            response.LoginAck("Microsoft SQL Server");
            response.EnvChange(4, PacketSize.ToString(), PacketSize.ToString());
            response.Done(0xFD, 0x0000, 0);
            return response.ToArray();
        }

        private static string LoginString(byte[] login, int field)
        {
            int offset = BitConverter.ToUInt16(login, field), length = BitConverter.ToUInt16(login, field + 2);
            return Encoding.Unicode.GetString(login, offset, length * 2);
        }

        // RPC: ALL_HEADERS, the procedure's name, option flags, then the parameters.
        private byte[] Call(byte[] rpc)
        {
            var reader = new BinaryReader(new MemoryStream(rpc), Encoding.Unicode);
            reader.ReadBytes(reader.ReadInt32() - 4);
            int nameLength = reader.ReadUInt16();
            string procedure = Encoding.Unicode.GetString(reader.ReadBytes(nameLength * 2));
            reader.ReadUInt16();
            var names = new List<string>();
            using var command = new NpgsqlCommand { Connection = _database };
            while (reader.BaseStream.Position < rpc.Length)
            {
                string name = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2)).TrimStart('@');
                byte status = reader.ReadByte();
                object value = ReadValue(reader);
                if ((status & 0x02) != 0) continue; // a default value: the procedure's own default applies
                names.Add(Quote(name) + " => $" + (names.Count + 1));
                command.Parameters.Add(new NpgsqlParameter { Value = value });
            }
            command.CommandText = "CALL " + Quote(procedure) + "(" + string.Join(", ", names) + ")";
            try
            {
                int rows = command.ExecuteNonQuery();
                var response = new TokenWriter();
                // SQL Server also returns the procedure's return status and any output parameter
                // values before DONEPROC. This stub sends only DONEPROC, with a row count when
                // PostgreSQL reports one.
                response.Done(0xFE, (ushort)(rows >= 0 ? 0x0010 : 0x0000), Math.Max(rows, 0));
                return response.ToArray();
            }
            catch (PostgresException ex)
            {
                // Every PostgreSQL error becomes error number 50000 at severity 16, whereas SQL
                // Server gives each error its own number and severity.
                return Error(50000, 16, ex.MessageText, procedure, 0x0002, 0xFE);
            }
        }

        // T-SQL names are not case sensitive; PostgreSQL folds unquoted names to lower case.
        private static string Quote(string name)
        {
            return "\"" + name.ToLowerInvariant().Replace("\"", "\"\"") + "\"";
        }

        private static object ReadValue(BinaryReader reader)
        {
            byte type = reader.ReadByte();
            switch (type)
            {
                case 0xA7: // BIGVARCHR
                case 0xE7: // NVARCHAR
                    int maxLength = reader.ReadUInt16();
                    reader.ReadBytes(5);
                    byte[] data = maxLength == 0xFFFF ? ReadPlp(reader) : ReadShortLengthBytes(reader);
                    if (data == null) return DBNull.Value;
                    return type == 0xE7 ? Encoding.Unicode.GetString(data) : VarCharEncoding.GetString(data);
                case 0x26: // INTN
                case 0x68: // BITN
                case 0x6F: // DATETIMN
                    reader.ReadByte();
                    int length = reader.ReadByte();
                    if (length == 0) return DBNull.Value;
                    byte[] bytes = reader.ReadBytes(length);
                    if (type == 0x68) return bytes[0] != 0;
                    if (type == 0x6F)
                        return new DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(BitConverter.ToUInt32(bytes, 4) * 10.0 / 3);
                    return length == 8 ? BitConverter.ToInt64(bytes, 0) : length == 2 ? BitConverter.ToInt16(bytes, 0) : length == 1 ? bytes[0] : (object)BitConverter.ToInt32(bytes, 0);
                default:
                    // SQL Server accepts many more parameter types. Here any other type throws
                    // IOException, which Run treats as a closed connection, so the session ends
                    // without an error reply.
                    throw new IOException("Parameter type 0x" + type.ToString("X2") + " is not supported");
            }
        }

        private static byte[] ReadShortLengthBytes(BinaryReader reader)
        {
            int length = reader.ReadUInt16();
            return length == 0xFFFF ? null : reader.ReadBytes(length);
        }

        // Partially length-prefixed: a total length (all ones for NULL), then chunks up to an empty one.
        private static byte[] ReadPlp(BinaryReader reader)
        {
            if (reader.ReadUInt64() == ulong.MaxValue) return null;
            var data = new MemoryStream();
            for (int chunk = reader.ReadInt32(); chunk > 0; chunk = reader.ReadInt32())
                data.Write(reader.ReadBytes(chunk));
            return data.ToArray();
        }

        private static byte[] Error(int number, byte severity, string message, string procedure, ushort doneStatus, byte doneToken)
        {
            var response = new TokenWriter();
            response.Error(number, severity, message, procedure);
            response.Done(doneToken, doneStatus, 0);
            return response.ToArray();
        }
    }
}
