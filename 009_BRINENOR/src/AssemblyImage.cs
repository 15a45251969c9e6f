/*
 * Reports whether a file is a managed .NET assembly by walking its PE headers: the DOS signature,
 * the offset to the PE header, the PE signature, then the CLI header entry in the optional
 * header's data directories. IsAssembly(string) opens the file read-only and hands the stream to a
 * private AssemblyImage, which disposes it when the check ends. Multi-byte values are read
 * little-endian, and the stream position is put back after the check.
 */
using System;
using System.IO;

namespace BRINENOR
{
    public class AssemblyImage : IDisposable
    {
        private Stream _stream;

        private AssemblyImage(Stream stream)
        {
            _stream = stream;
        }

        private bool Advance(int length)
        {
            // Refuses a skip that would reach or pass the end, so the reads that follow stay
            // inside the stream.
            if (_stream.Position + length >= _stream.Length) return false;
            _stream.Seek(length, SeekOrigin.Current);
            return true;
        }

        private bool MoveTo(UInt32 position)
        {
            if (position >= _stream.Length) return false;
            _stream.Position = position;
            return true;
        }

        void IDisposable.Dispose()
        {
            _stream.Dispose();
        }

        private UInt16 ReadUInt16()
        {
            return (UInt16)(_stream.ReadByte() | _stream.ReadByte() << 8);
        }

        private UInt32 ReadUInt32()
        {
            return (UInt32)(_stream.ReadByte() | _stream.ReadByte() << 8 | _stream.ReadByte() << 16 | _stream.ReadByte() << 24);
        }

        private bool IsManagedAssembly()
        {
            Int64 position = _stream.Position;
            bool isManagedAssembly;
            _stream.Position = 0;
            // Files shorter than this are rejected before any header is read; after the two-byte
            // DOS signature at offset 0, skipping 0x3A bytes lands on offset 0x3C, whose UInt32 is
            // the PE header offset that MoveTo jumps to.
            if (_stream.Length < 0x13E)
            {
                isManagedAssembly = false;
            }
            else if (ReadUInt16() != 0x5A4D)
            {
                isManagedAssembly = false;
            }
            else if (!Advance(0x3A))
            {
                isManagedAssembly = false;
            }
            else if (!MoveTo(ReadUInt32()))
            {
                isManagedAssembly = false;
            }
            else if (ReadUInt32() != 0x4550)
            {
                isManagedAssembly = false;
            }
            else if (!Advance(20))
            {
                isManagedAssembly = false;
            }
            else if (!Advance(ReadUInt16() == 0x20B ? 222 : 206))
            {
                isManagedAssembly = false;
            }
            else
            {
                // After the 20-byte COFF header, the optional-header magic picks the layout: 0x20B
                // (PE32+) skips 222 more bytes and anything else skips 206, reaching the CLI
                // header directory RVA at optional-header offset 224 or 208; a nonzero RVA means
                // managed.
                isManagedAssembly = (ReadUInt32() != 0);
            }
            // Restores the caller's position, so the check leaves the stream where it found it.
            _stream.Position = position;
            return isManagedAssembly;
        }

        public static bool IsAssembly(string file)
        {
            using (FileStream stream = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                return IsAssembly(stream);
            }
        }

        private static bool IsAssembly(Stream stream)
        {
            using (AssemblyImage image = new AssemblyImage(stream))
            {
                return image.IsManagedAssembly();
            }
        }
    }
}
