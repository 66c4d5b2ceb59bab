// Stand-in for SQL Server: writes the TDS 7.4 tokens of its answers.
using System;
using System.IO;
using System.Text;

namespace SqlServerStandIn
{
    internal sealed class TokenWriter
    {
        private readonly MemoryStream _buffer = new MemoryStream();
        private readonly BinaryWriter _writer;

        public TokenWriter()
        {
            _writer = new BinaryWriter(_buffer, Encoding.Unicode);
        }

        public byte[] ToArray() => _buffer.ToArray();

        private static byte[] BVarChar(string text)
        {
            var bytes = new byte[1 + text.Length * 2];
            bytes[0] = (byte)text.Length;
            Encoding.Unicode.GetBytes(text, 0, text.Length, bytes, 1);
            return bytes;
        }

        private void Token(byte token, params byte[][] parts)
        {
            _writer.Write(token);
            int length = 0;
            foreach (byte[] part in parts) length += part.Length;
            _writer.Write((ushort)length);
            foreach (byte[] part in parts) _writer.Write(part);
        }

        public void EnvChange(byte type, string newValue, string oldValue)
        {
            Token(0xE3, new[] { type }, BVarChar(newValue), BVarChar(oldValue));
        }

        public void EnvChangeCollation(byte[] collation)
        {
            Token(0xE3, new byte[] { 7, (byte)collation.Length }, collation, new byte[] { 0 });
        }

        // Interface SQL, TDS 7.4 (bytes high first), server name and version 11.0.
        public void LoginAck(string serverName)
        {
            Token(0xAD, new byte[] { 0x01, 0x74, 0x00, 0x00, 0x04 }, BVarChar(serverName), new byte[] { 11, 0, 0, 0 });
        }

        public void Error(int number, byte severity, string message, string procedure)
        {
            var text = new byte[2 + message.Length * 2];
            BitConverter.GetBytes((ushort)message.Length).CopyTo(text, 0);
            Encoding.Unicode.GetBytes(message, 0, message.Length, text, 2);
            Token(0xAA, BitConverter.GetBytes(number), new byte[] { 1, severity }, text, BVarChar("127.0.0.1"), BVarChar(procedure), BitConverter.GetBytes(1));
        }

        public void Done(byte token, ushort status, long rowCount)
        {
            _writer.Write(token);
            _writer.Write(status);
            // Current command is fixed here; SQL Server sets it from the statement run.
            _writer.Write((ushort)0x00E0);
            _writer.Write(rowCount);
        }
    }
}
