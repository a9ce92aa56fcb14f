// Stands in for the Windows Credential Manager (a host) behind the maker's stored credentials:
// credentials are kept in one per-user file, the secrets protected for the current user.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Xml.Serialization;

namespace Pelvera.Windows.Management
{
    /// <summary>One credential as the store keeps it.</summary>
    [Serializable]
    public partial class CredentialEntry
    {
        public string TargetName { get; set; }

        /// <summary>Credential type number (StoredCredentialType).</summary>
        public int Type { get; set; }

        public string UserName { get; set; }

        /// <summary>The secret, protected for the current user (base64).</summary>
        public string ProtectedSecret { get; set; }

        /// <summary>Persistence number (StoredCredentialPersistence).</summary>
        public int Persistence { get; set; }

        public string Description { get; set; }

        public DateTime LastWritten { get; set; }
    }

    /// <summary>The per-user credential file: read, write, delete and list credentials by target name and type.</summary>
    public static partial class CredentialStore
    {
        private static readonly object syncRoot = new object();

        public static string StoreFile
        {
            get
            {
                string root = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                if (string.IsNullOrEmpty(root))
                {
                    root = Path.GetTempPath();
                }
                return Path.Combine(Path.Combine(root, "Pelvera"), "Credentials.xml");
            }
        }

        public static CredentialEntry Find(string targetName, int type)
        {
            lock (syncRoot)
            {
                foreach (CredentialEntry entry in ReadAll())
                {
                    if (Matches(entry, targetName, type))
                    {
                        return entry;
                    }
                }
                return null;
            }
        }

        /// <summary>Adds the credential or replaces the one with the same target name and type.</summary>
        public static void Write(CredentialEntry credential)
        {
            lock (syncRoot)
            {
                List<CredentialEntry> entries = ReadAll();
                entries.RemoveAll(e => Matches(e, credential.TargetName, credential.Type));
                credential.LastWritten = DateTime.Now;
                entries.Add(credential);
                WriteAll(entries);
            }
        }

        /// <summary>Removes the credential; returns false when there was none.</summary>
        public static bool Delete(string targetName, int type)
        {
            lock (syncRoot)
            {
                List<CredentialEntry> entries = ReadAll();
                int removed = entries.RemoveAll(e => Matches(e, targetName, type));
                if (removed > 0)
                {
                    WriteAll(entries);
                }
                return removed > 0;
            }
        }

        /// <summary>Credentials whose target name matches the filter ("*" or null for all, "prefix*" for a prefix).</summary>
        public static List<CredentialEntry> Enumerate(string filter)
        {
            lock (syncRoot)
            {
                List<CredentialEntry> result = new List<CredentialEntry>();
                foreach (CredentialEntry entry in ReadAll())
                {
                    if (MatchesFilter(entry.TargetName, filter))
                    {
                        result.Add(entry);
                    }
                }
                return result;
            }
        }

        public static string Protect(byte[] secret)
        {
            if (secret == null)
            {
                return null;
            }
            return Convert.ToBase64String(ProtectedData.Protect(secret, null, DataProtectionScope.CurrentUser));
        }

        public static byte[] Unprotect(string protectedSecret)
        {
            if (string.IsNullOrEmpty(protectedSecret))
            {
                return new byte[0];
            }
            return ProtectedData.Unprotect(Convert.FromBase64String(protectedSecret), null, DataProtectionScope.CurrentUser);
        }

        private static bool Matches(CredentialEntry entry, string targetName, int type)
        {
            return entry.Type == type && string.Equals(entry.TargetName, targetName, StringComparison.OrdinalIgnoreCase);
        }

        private static bool MatchesFilter(string targetName, string filter)
        {
            if (string.IsNullOrEmpty(filter) || filter == "*")
            {
                return true;
            }
            if (filter.EndsWith("*", StringComparison.Ordinal))
            {
                return targetName != null && targetName.StartsWith(filter.Substring(0, filter.Length - 1), StringComparison.OrdinalIgnoreCase);
            }
            return string.Equals(targetName, filter, StringComparison.OrdinalIgnoreCase);
        }

        private static List<CredentialEntry> ReadAll()
        {
            string file = StoreFile;
            if (!File.Exists(file))
            {
                return new List<CredentialEntry>();
            }
            using (FileStream stream = File.OpenRead(file))
            {
                return (List<CredentialEntry>)new XmlSerializer(typeof(List<CredentialEntry>)).Deserialize(stream);
            }
        }

        private static void WriteAll(List<CredentialEntry> entries)
        {
            string file = StoreFile;
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            string temporary = file + ".tmp";
            using (FileStream stream = new FileStream(temporary, FileMode.Create, FileAccess.Write))
            {
                new XmlSerializer(typeof(List<CredentialEntry>)).Serialize(stream, entries);
            }
            if (File.Exists(file))
            {
                File.Delete(file);
            }
            File.Move(temporary, file);
        }
    }
}
