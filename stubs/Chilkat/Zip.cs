// Stand-in for the commercial Chilkat .NET component (Chilkat.Zip, Chilkat.ZipEntry, Chilkat.Mime),
// which is not served here. It has only the members 014_ELBERIA/src/zip.vb calls and hands the work
// to served code: SharpZipLib 1.4.2 for zip files (WinZip AES when Encryption = 4, PKZIP classic
// when only a password is set) and System.IO.Compression's DeflateStream for the in-memory entries
// (AppendData / Copy / AppendCompressed / Inflate). It has no unlock code of its own: UnlockComponent
// takes the code the caller passes and does nothing with it.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using SZ = ICSharpCode.SharpZipLib.Zip;
using ICSharpCode.SharpZipLib.Checksum;
using ICSharpCode.SharpZipLib.Encryption;

namespace Chilkat
{
    public class Mime
    {
        /// <summary>
        /// Returns nothing here, while Chilkat's UnlockComponent returns a bool.
        /// </summary>
        public void UnlockComponent(string unlockCode) { }
    }

    public class ZipEntry
    {
        readonly Zip _owner;
        readonly byte[] _plain;       // AppendData: the data as given
        readonly byte[] _compressed;  // AppendCompressed: raw deflate, encrypted when the zip has a password

        internal ZipEntry(Zip owner, string fileName, bool isDirectory, byte[] plain, byte[] compressed)
        {
            _owner = owner; FileName = fileName; IsDirectory = isDirectory; _plain = plain; _compressed = compressed;
        }

        public string FileName { get; private set; }
        public bool IsDirectory { get; private set; }

        /// <summary>The entry's compressed data: raw deflate, then PKZIP classic encryption when
        /// PasswordProtect is on (12-byte header whose last byte is the CRC's high byte).</summary>
        public byte[] Copy()
        {
            if (_compressed != null) return (byte[])_compressed.Clone();
            byte[] deflated;
            using (var ms = new MemoryStream())
            {
                using (var ds = new DeflateStream(ms, CompressionLevel.Optimal, true))
                    ds.Write(_plain, 0, _plain.Length);
                deflated = ms.ToArray();
            }
            string pwd = _owner.PasswordForEntries;
            if (string.IsNullOrEmpty(pwd)) return deflated;
            var crc = new Crc32(); crc.Update(_plain);
            var header = new byte[12];
            new Random().NextBytes(header);
            header[11] = (byte)(crc.Value >> 24);
            var data = new byte[12 + deflated.Length];
            Buffer.BlockCopy(header, 0, data, 0, 12);
            Buffer.BlockCopy(deflated, 0, data, 12, deflated.Length);
            return Transform(pwd, data, true);
        }

        /// <summary>The entry's data uncompressed.</summary>
        public byte[] Inflate()
        {
            if (_plain != null) return (byte[])_plain.Clone();
            byte[] data = _compressed;
            string pwd = _owner.PasswordForEntries;
            byte check = 0;
            if (!string.IsNullOrEmpty(pwd))
            {
                data = Transform(pwd, data, false);
                check = data[11];
                var rest = new byte[data.Length - 12];
                Buffer.BlockCopy(data, 12, rest, 0, rest.Length);
                data = rest;
            }
            byte[] result;
            using (var ds = new DeflateStream(new MemoryStream(data), CompressionMode.Decompress))
            using (var outMs = new MemoryStream())
            {
                ds.CopyTo(outMs);
                result = outMs.ToArray();
            }
            if (!string.IsNullOrEmpty(pwd))
            {
                var crc = new Crc32(); crc.Update(result);
                if ((byte)(crc.Value >> 24) != check) throw new InvalidDataException("Invalid password");
            }
            return result;
        }

        static byte[] Transform(string password, byte[] data, bool encrypt)
        {
            using (var alg = new PkzipClassicManaged())
            {
                byte[] key = PkzipClassic.GenerateKeys(Encoding.UTF8.GetBytes(password));
                using (var t = encrypt ? alg.CreateEncryptor(key, null) : alg.CreateDecryptor(key, null))
                    return t.TransformFinalBlock(data, 0, data.Length);
            }
        }
    }

    public class Zip
    {
        string _password = "";
        string _path;
        readonly List<ZipEntry> _entries = new List<ZipEntry>();
        readonly List<KeyValuePair<string, string>> _toAdd = new List<KeyValuePair<string, string>>();

        public void UnlockComponent(string unlockCode) { }

        /// <summary>0 none, 4 WinZip AES (the only scheme zip.vb sets).</summary>
        public int Encryption { get; set; }
        public int EncryptKeyLength { get; set; } = 128;
        public bool PasswordProtect { get; set; }
        public string DecryptPassword { get; set; } = "";
        public string LastErrorText { get; private set; } = "";
        public int NumEntries { get { return _entries.Count; } }

        public void SetPassword(string password) { _password = password ?? ""; }

        internal string PasswordForEntries
        {
            get
            {
                if (!PasswordProtect) return "";
                return string.IsNullOrEmpty(DecryptPassword) ? _password : DecryptPassword;
            }
        }

        string ReadPassword
        {
            get { return !string.IsNullOrEmpty(DecryptPassword) ? DecryptPassword : _password; }
        }

        public ZipEntry GetEntryByIndex(int index) { return _entries[index]; }

        public ZipEntry AppendData(string fileName, byte[] data)
        {
            var e = new ZipEntry(this, fileName, false, data ?? new byte[0], null);
            _entries.Add(e);
            return e;
        }

        public ZipEntry AppendCompressed(string fileName, byte[] compressed)
        {
            var e = new ZipEntry(this, fileName, false, null, compressed ?? new byte[0]);
            _entries.Add(e);
            return e;
        }

        public bool OpenZip(string zipPath)
        {
            _entries.Clear();
            _path = zipPath;
            try
            {
                using (var zf = new SZ.ZipFile(zipPath))
                    foreach (SZ.ZipEntry ze in zf)
                        _entries.Add(new ZipEntry(this, ze.Name, ze.IsDirectory, null, null));
                return true;
            }
            catch (Exception ex) { LastErrorText = ex.Message; return false; }
        }

        /// <summary>Extracts the opened zip under dirPath; returns the number of files, or -1.</summary>
        public int Unzip(string dirPath)
        {
            try
            {
                int n = 0;
                using (var zf = new SZ.ZipFile(_path))
                {
                    if (ReadPassword != "") zf.Password = ReadPassword;
                    string root = Path.GetFullPath(dirPath);
                    foreach (SZ.ZipEntry ze in zf)
                    {
                        string target = Path.GetFullPath(Path.Combine(root, ze.Name));
                        if (!target.StartsWith(root, StringComparison.Ordinal)) throw new IOException("Entry outside the target folder: " + ze.Name);
                        if (ze.IsDirectory) { Directory.CreateDirectory(target); continue; }
                        Directory.CreateDirectory(Path.GetDirectoryName(target));
                        using (var input = zf.GetInputStream(ze))
                        using (var output = File.Create(target))
                            input.CopyTo(output);
                        n++;
                    }
                }
                return n;
            }
            catch (Exception ex) { LastErrorText = ex.Message; return -1; }
        }

        public bool IsPasswordProtected(string zipPath)
        {
            using (var zf = new SZ.ZipFile(zipPath))
                foreach (SZ.ZipEntry ze in zf)
                    if (ze.IsCrypted) return true;
            return false;
        }

        public bool NewZip(string zipPath)
        {
            _path = zipPath; _entries.Clear(); _toAdd.Clear();
            return true;
        }

        /// <summary>Adds the files matching a path or a wildcard pattern (file names as entry names).</summary>
        public bool AppendFiles(string filePattern, bool recurse)
        {
            string dir = Path.GetDirectoryName(Path.GetFullPath(filePattern));
            string pattern = Path.GetFileName(filePattern);
            var found = Directory.GetFiles(dir, pattern, recurse ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
            foreach (var f in found)
            {
                string name = f.Substring(dir.Length).TrimStart(Path.DirectorySeparatorChar, '/').Replace('\\', '/');
                _toAdd.Add(new KeyValuePair<string, string>(name, f));
                // These entries also hold no data. The files are read only when WriteZip writes
                // them.
                _entries.Add(new ZipEntry(this, name, false, null, null));
            }
            if (found.Length == 0) LastErrorText = "No file matches " + filePattern;
            return found.Length > 0;
        }

        /// <summary>
        /// Writes only the files queued by AppendFiles, so entries made by AppendData or
        /// AppendCompressed are left out, whereas Chilkat writes every entry. A failure here throws
        /// instead of returning false with LastErrorText set.
        /// </summary>
        public bool WriteZip()
        {
            using (var fs = File.Create(_path))
            using (var zos = new SZ.ZipOutputStream(fs))
            {
                if (_password != "" && (Encryption == 4 || PasswordProtect)) zos.Password = _password;
                foreach (var kv in _toAdd)
                {
                    var ze = new SZ.ZipEntry(kv.Key) { DateTime = File.GetLastWriteTime(kv.Value) };
                    if (_password != "" && Encryption == 4) ze.AESKeySize = EncryptKeyLength;
                    zos.PutNextEntry(ze);
                    using (var input = File.OpenRead(kv.Value)) input.CopyTo(zos);
                    zos.CloseEntry();
                }
                zos.Finish();
            }
            return true;
        }

        public void CloseZip()
        {
            _entries.Clear(); _toAdd.Clear(); _path = null;
        }
    }
}
