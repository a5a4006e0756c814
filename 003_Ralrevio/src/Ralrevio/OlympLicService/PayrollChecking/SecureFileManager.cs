/*
 * Keeps files under one root folder open with exclusive access and locked across their full length
 * for the life of the instance. OpenFile is the single entry point: it caches one FileStream per
 * relative name and, when asked, creates a missing file as hidden with an ACL limited to
 * LocalSystem. ReadAllBytes and WriteAllBytes work through that cache, and LockAllFiles opens
 * every existing .oly file up front. Dispose closes all cached streams.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.ServiceProcess;

namespace Ralrevio.OlympLicService.PayrollChecking
{
    internal class SecureFileManager : IDisposable
    {
        /// <summary>
        /// Keyed by the relative name as passed in, compared case-insensitively under the current
        /// culture.
        /// </summary>
        Dictionary<string, FileStream> _lockedFiles;
        string _rootFolder;

        public SecureFileManager(string rootFolder)
        {
            _lockedFiles = new Dictionary<string, FileStream>(StringComparer.CurrentCultureIgnoreCase);
            _rootFolder = rootFolder;
        }

        #region IDisposable Members

        public void Dispose()
        {
            foreach (KeyValuePair<string, FileStream> file in _lockedFiles)
            {
                file.Value.Close();
                file.Value.Dispose();
            }
            _lockedFiles.Clear();
        }

        #endregion

        /// <summary>
        /// Returns null for an empty name or on any failure, and returns a cached stream without
        /// reopening it. FileShare.None together with the lock across the full length keeps other
        /// handles out.
        /// </summary>
        FileStream OpenFile(string filePath, bool create)
        {
            string fileName = string.Format(@"{0}\{1}", _rootFolder, filePath);
            if (string.IsNullOrEmpty(filePath))
                return null;
            if (_lockedFiles.ContainsKey(filePath))
                return _lockedFiles[filePath];
            try
            {
                FileStream fs = null;
                // A new file is created, hidden, protected and closed, then reopened below, so new
                // and existing files are opened and locked the same way.
                if (!File.Exists(fileName) && create)
                {
                    fs = File.Create(fileName);
                    if (fs != null)
                    {
                        File.SetAttributes(fileName, FileAttributes.Hidden);
                        SetFileProtection(fileName);
                    }
                    fs.Close();
                }
                fs = new FileStream(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None);
                if (fs != null)
                {
                    fs.Lock(0, fs.Length);
                    _lockedFiles.Add(filePath, fs);
                }
                return fs;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Passes only the file name because OpenFile adds the root folder; missing files are never
        /// created here.
        /// </summary>
        public void LockAllFiles()
        {
            foreach (string filePath in Directory.EnumerateFiles(_rootFolder, "*.oly"))
                OpenFile(Path.GetFileName(filePath), false);
        }

        /// <summary>
        /// Makes LocalSystem the owner with full control and drops inherited rules, so no other
        /// account keeps access through the folder.
        /// </summary>
        void SetFileProtection(string fileName)
        {
            FileSecurity security = new FileSecurity();
            SecurityIdentifier securityIdentifier = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
            FileSystemAccessRule accessRule = new FileSystemAccessRule(securityIdentifier, FileSystemRights.FullControl, InheritanceFlags.None, PropagationFlags.None, AccessControlType.Allow);
            security.AddAccessRule(accessRule);
            security.SetOwner(securityIdentifier);
            security.SetAccessRuleProtection(true, false);
            try
            {
                File.SetAccessControl(fileName, security);
            }
            catch (PlatformNotSupportedException)
            { }
        }

        /// <summary>
        /// Returns null if the file cannot be opened; otherwise it reads the cached stream from
        /// offset 0 through its current length.
        /// </summary>
        public byte[] ReadAllBytes(string filePath)
        {
            FileStream fs = OpenFile(filePath, false);
            byte[] result = null;
            if (fs != null)
            {
                fs.Seek(0, SeekOrigin.Begin);
                result = new byte[fs.Length];
                for (int i = 0; i < fs.Length; i++)
                    result[i] = (byte)fs.ReadByte();
            }
            return result;
        }

        /// <summary>
        /// Unlocks the range locked before, which has the old length, then writes, truncates,
        /// flushes to disk and locks the new length. Example: writing 4 bytes over a 10-byte file
        /// leaves a 4-byte file locked from 0 to 4.
        /// </summary>
        public void WriteAllBytes(string filePath, byte[] bytes)
        {
            FileStream fs = OpenFile(filePath, true);
            if (fs != null)
            {
                fs.Seek(0, SeekOrigin.Begin);
                fs.Unlock(0, fs.Length);
                foreach (byte @byte in bytes)
                    fs.WriteByte(@byte);
                fs.SetLength(bytes.Length);
                fs.Flush(true);
                fs.Lock(0, fs.Length);
            }
        }
    }
}
