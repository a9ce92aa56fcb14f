// Stands in for the maker's Pelvera.Windows.Application.Text stored credentials, a wrapper of the
// Windows Credential Manager (a host). The credentials are kept by Pelvera.Windows.Management's
// per-user CredentialStore file instead.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using Pelvera.Windows.Management;

namespace Pelvera.Windows.Application.Text
{
    /// <summary>Kinds of stored credentials (values as in the Windows Credential Manager).</summary>
    public enum StoredCredentialType
    {
        Generic = 1,
        DomainPassword = 2,
        DomainCertificate = 3,
        DomainVisiblePassword = 4
    }

    /// <summary>How long a stored credential lasts (values as in the Windows Credential Manager).</summary>
    public enum StoredCredentialPersistence
    {
        Session = 1,
        LocalComputer = 2,
        Enterprise = 3
    }

    public partial class StoredCredential : IDisposable
    {
        private SecureString password;

        public StoredCredential(string targetName, StoredCredentialType type)
        {
            TargetName = targetName;
            Type = type;
            Persistence = StoredCredentialPersistence.LocalComputer;
        }

        public StoredCredential(string targetName, StoredCredentialType type, string userName, SecureString password, StoredCredentialPersistence persistence, string description)
            : this(targetName, type)
        {
            UserName = userName;
            Password = password;
            Persistence = persistence;
            Description = description;
        }

        public string TargetName { get; set; }

        public StoredCredentialType Type { get; set; }

        public string UserName { get; set; }

        public string Description { get; set; }

        public StoredCredentialPersistence Persistence { get; set; }

        /// <summary>The secret; the credential keeps its own read-only copy.</summary>
        public SecureString Password
        {
            get
            {
                return password;
            }
            set
            {
                if (password != null)
                {
                    password.Dispose();
                }
                password = value != null ? value.Copy() : null;
                if (password != null)
                {
                    password.MakeReadOnly();
                }
            }
        }

        public static bool Exists(string targetName, StoredCredentialType type)
        {
            return CredentialStore.Find(targetName, (int)type) != null;
        }

        public static bool Delete(string targetName, StoredCredentialType type)
        {
            return CredentialStore.Delete(targetName, (int)type);
        }

        /// <summary>Reads the credential back; throws when it is not stored.</summary>
        public void Load()
        {
            CredentialEntry entry = CredentialStore.Find(TargetName, (int)Type);
            if (entry == null)
            {
                throw new InvalidOperationException("Element not found: no stored credential '" + TargetName + "' of type " + Type + ".");
            }
            LoadFrom(entry);
        }

        /// <summary>Stores the credential, replacing one of the same name and type.</summary>
        public void Save()
        {
            if (string.IsNullOrEmpty(TargetName))
            {
                throw new InvalidOperationException("A stored credential needs a target name.");
            }

            CredentialEntry entry = new CredentialEntry();
            entry.TargetName = TargetName;
            entry.Type = (int)Type;
            entry.UserName = UserName;
            entry.Persistence = (int)Persistence;
            entry.Description = Description;
            entry.ProtectedSecret = CredentialStore.Protect(Encoding.Unicode.GetBytes(ToPlainText(password)));
            CredentialStore.Write(entry);
        }

        public void Dispose()
        {
            if (password != null)
            {
                password.Dispose();
                password = null;
            }
        }

        internal void LoadFrom(CredentialEntry entry)
        {
            TargetName = entry.TargetName;
            Type = (StoredCredentialType)entry.Type;
            UserName = entry.UserName;
            Description = entry.Description;
            Persistence = (StoredCredentialPersistence)entry.Persistence;

            string secret = Encoding.Unicode.GetString(CredentialStore.Unprotect(entry.ProtectedSecret));
            SecureString loaded = new SecureString();
            foreach (char c in secret)
            {
                loaded.AppendChar(c);
            }
            Password = loaded;
            loaded.Dispose();
        }

        private static string ToPlainText(SecureString secure)
        {
            if (secure == null)
            {
                return string.Empty;
            }
            IntPtr pointer = Marshal.SecureStringToBSTR(secure);
            try
            {
                return Marshal.PtrToStringBSTR(pointer);
            }
            finally
            {
                Marshal.ZeroFreeBSTR(pointer);
            }
        }
    }

    /// <summary>The stored credentials whose target name matches a filter ("*" for all).</summary>
    public partial class StoredCredentialCache : IEnumerable<StoredCredential>, IDisposable
    {
        private readonly List<StoredCredential> credentials = new List<StoredCredential>();

        public StoredCredentialCache(string filter)
        {
            foreach (CredentialEntry entry in CredentialStore.Enumerate(filter))
            {
                StoredCredential credential = new StoredCredential(entry.TargetName, (StoredCredentialType)entry.Type);
                credential.LoadFrom(entry);
                credentials.Add(credential);
            }
        }

        public IEnumerator<StoredCredential> GetEnumerator()
        {
            return credentials.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Dispose()
        {
            foreach (StoredCredential credential in credentials)
            {
                credential.Dispose();
            }
            credentials.Clear();
        }
    }
}
