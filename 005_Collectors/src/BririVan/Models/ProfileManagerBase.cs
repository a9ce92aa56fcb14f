/*
 * Stores user accounts as generic stored credentials tagged with a fixed description, and turns
 * them back into ICredentials or a plain password on demand. Passwords go through
 * Cryptographer.AesEncrypt before entering a SecureString and the store, and through AesDecrypt
 * after being read back, always with the same constant parameters. IsProfileExists is the gate for
 * reading, updating and removing: a credential counts as a profile only if it is generic and
 * carries the description. Separately, LazyAddProfile keeps one account in static fields, in
 * memory only, until CommitLazyAdd writes it to the store.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Security;
using Pelvera.DockitSPMgrService.Logging;
using Pelvera.Windows.Application.Text;
using Pelvera.Windows.Application.Text;


namespace BririVan.Models
{
    public class ProfileManagerBase
    {
        #region Constants

        /// <summary>
        /// These values are passed unchanged to both AesEncrypt and AesDecrypt. Changing any of
        /// them means passwords already stored with the old values are decrypted with different
        /// parameters than they were encrypted with.
        /// </summary>
        private const string ProfilePassPhrase = "profilesecure";
        private const string ProfileSaltValue = "storedcredential";
        private const int PasswordIterations = 1000;
        private const string InitVector = "2!@3e#$m%^&n*()!";

        private const int KeySize = 256;

        /// <summary>
        /// A convenient constant to use whenever the same Description for
        /// a StoredCredential is to be used. All stored profiles carry this
        /// Description to indicate that they are managed by this product.
        /// </summary>
        private const string StoredProfileDescription = "Pelvera Stored Profile";

        #endregion

        /// <summary>
        /// Retrieves the NetworkCredentials from the Stored Profile
        /// </summary>
        public static ICredentials GetNetworkCredential(string profileName)
        {
            StoredCredential storedCredential = null;
            // Fallback result: if the profile is missing or any step below throws, the caller gets
            // the process's default credentials rather than null.
            ICredentials networkCredential = System.Net.CredentialCache.DefaultCredentials;

            string userName = string.Empty;
            string domain = string.Empty;

            if (IsProfileExists(profileName))
            {
                try
                {
                    storedCredential = new StoredCredential(profileName, StoredCredentialType.Generic);
                    storedCredential.Load();
                    string insecurePassword = null;

                    // The SecureString is copied to an unmanaged BSTR to get its text; the finally
                    // frees that BSTR even if decryption throws.
                    IntPtr insecurePasswordPtr = Marshal.SecureStringToBSTR(storedCredential.Password);
                    try
                    {
                        insecurePassword = Marshal.PtrToStringBSTR(insecurePasswordPtr);
                        // The stored password is the AesEncrypt output written by AddProfile or
                        // UpdateProfile, so it must be decrypted before use.
                        insecurePassword = Cryptographer.AesDecrypt(insecurePassword, ProfilePassPhrase, ProfileSaltValue, PasswordIterations, InitVector, KeySize);
                    }
                    finally
                    {
                        Marshal.FreeBSTR(insecurePasswordPtr);
                    }

                    // Splits the stored user name; for example, "SALES\svc01" gives domain "SALES"
                    // and account "svc01".
                    GetUserAndDomainName(storedCredential.UserName, ref domain, ref userName);

                    // Without a domain, the two-argument constructor is used and the credential's
                    // domain stays empty.
                    if (string.IsNullOrEmpty(domain))
                    {
                        networkCredential = new System.Net.NetworkCredential(userName, insecurePassword);
                    }
                    else
                    {
                        networkCredential = new System.Net.NetworkCredential(userName, insecurePassword, domain);
                    }
                }
                catch (Exception exception)
                {
                    Log.WriteLine("ProfileManagerBase", "GetNetworkCredential", new string[] { profileName, exception.Message });
                }
                finally
                {
                    if (storedCredential != null)
                    {
                        storedCredential.Dispose();
                        storedCredential = null;
                    }
                }
            }
            return networkCredential;
        }

        /// <summary>
        /// Checks for the availability of a Profile
        /// </summary>
        public static bool IsProfileExists(string profileName)
        {
            bool status = false;
            // A generic credential with this name that lacks the description still yields false,
            // so entries without the tag are never treated as profiles.
            if (StoredCredential.Exists(profileName, StoredCredentialType.Generic))
            {
                StoredCredential storedCredential = null;
                try
                {
                    storedCredential = new StoredCredential(profileName, StoredCredentialType.Generic);
                    storedCredential.Load();
                    // The description comparison ignores case.
                    status = (string.Equals(storedCredential.Description, StoredProfileDescription, StringComparison.InvariantCultureIgnoreCase)) ? true : false;
                }
                catch (Exception exception)
                {
                    // A failing Load is logged and reported as a missing profile.
                    Log.WriteLine("ProfileManagerBase", "IsProfileExists", new string[] { profileName, exception.Message });
                }
                finally
                {
                    if (storedCredential != null)
                    {
                        storedCredential.Dispose();
                        storedCredential = null;
                    }
                }
            }
            return status;
        }

        /// <summary>
        /// Gets all the available profiles
        /// </summary>
        public static string[] GetProfiles(bool includeLazyAddUser = false)
        {
            List<string> profilesStore = new List<string>();

            try
            {
                // Enumerates every stored credential matched by the "*" filter; the using block
                // disposes the cache.
                using (StoredCredentialCache storedCredentialCaChe = new StoredCredentialCache("*"))
                {
                    foreach (StoredCredential storedCredential in storedCredentialCaChe)
                    {
                        // Applies the same test as IsProfileExists to each entry, so the list
                        // holds the target names of tagged profiles only.
                        if (storedCredential.Type == StoredCredentialType.Generic && string.Equals(storedCredential.Description, StoredProfileDescription, StringComparison.InvariantCultureIgnoreCase))
                        {
                            profilesStore.Add(storedCredential.TargetName);
                        }
                    }
                }

                // A pending lazy account is listed only on request and only once, even though it
                // is not yet in the store.
                if (includeLazyAddUser && lazyUserName != "" && !profilesStore.Contains(lazyUserName))
                {
                    profilesStore.Add(lazyUserName);
                }

            }
            catch (Exception exception)
            {
                // On failure, the names gathered so far are still returned, so the result can be
                // partial.
                Log.WriteLine("ProfileManagerBase", "GetProfiles", new string[] { exception.Message });
            }

            profilesStore.TrimExcess();
            return profilesStore.ToArray();
        }

        /// <summary>
        /// Adds a profile to the store
        /// </summary>
        public static bool AddProfile(string userName, string password)
        {
            SecureString securePassword = null;
            StoredCredential storedCredential = null;
            bool status = false;

            try
            {
                // Uses the raw Exists check, not IsProfileExists: any generic credential with this
                // name, tagged or not, makes the method return false without changes. Changing the
                // password of an existing profile goes through UpdateProfile instead.
                if (!StoredCredential.Exists(userName, StoredCredentialType.Generic))
                {
                    securePassword = new SecureString();
                    // The encrypted text, not the plain password, is what goes into the
                    // SecureString and the store.
                    password = Cryptographer.AesEncrypt(password, ProfilePassPhrase, ProfileSaltValue, PasswordIterations, InitVector, KeySize);
                    char[] securedStr = password.ToCharArray();
                    foreach (char item in securedStr)
                    {
                        securePassword.AppendChar(item);
                    }

                    // Target name and user name are both the given name, and the description tag
                    // is what later makes IsProfileExists and GetProfiles recognise the entry.
                    storedCredential = new StoredCredential(userName, StoredCredentialType.Generic, userName, securePassword, StoredCredentialPersistence.Enterprise, StoredProfileDescription);
                    storedCredential.Save();
                    // True only once Save returns without throwing.
                    status = true;
                }
            }
            catch (Exception exception)
            {
                status = false;
                Log.WriteLine("ProfileManagerBase", "AddProfile", new string[] { userName, exception.Message });
            }
            finally
            {
                // The credential and the SecureString are disposed on every path, success or
                // failure.
                if (storedCredential != null)
                {
                    storedCredential.Dispose();
                    storedCredential = null;
                }
                if (securePassword != null)
                {
                    securePassword.Dispose();
                    securePassword = null;
                }
            }

            return status;
        }

        /// <summary>
        /// Updates the existing profile
        /// </summary>
        public static bool UpdateProfile(string userName, string password)
        {
            SecureString securePassword = null;
            StoredCredential storedCredential = null;
            bool status = false;

            // Only tagged profiles are updated; for an unknown name nothing is written and false
            // is returned.
            if (IsProfileExists(userName))
            {
                try
                {
                    storedCredential = new StoredCredential(userName, StoredCredentialType.Generic);
                    storedCredential.Load();
                    securePassword = new SecureString();

                    password = Cryptographer.AesEncrypt(password, ProfilePassPhrase, ProfileSaltValue, PasswordIterations, InitVector, KeySize);
                    char[] securedStr = password.ToCharArray();
                    foreach (char item in securedStr)
                    {
                        securePassword.AppendChar(item);
                    }
                    // Only the password is replaced; the other properties keep the values read by
                    // Load.
                    storedCredential.Password = securePassword;
                    storedCredential.Save();
                    status = true;
                }
                catch (Exception exception)
                {
                    status = false;
                    Log.WriteLine("ProfileManagerBase", "UpdateProfile", new string[] { userName, exception.Message });
                }
                finally
                {
                    if (storedCredential != null)
                    {
                        storedCredential.Dispose();
                        storedCredential = null;
                    }
                    if (securePassword != null)
                    {
                        securePassword.Dispose();
                        securePassword = null;
                    }
                }
            }

            return status;
        }

        /// <summary>
        /// Removes an existing profile from the store
        /// </summary>
        public static bool RemoveProfile(string userName)
        {
            bool status = false;

            try
            {
                // An untagged credential with this name is left alone and false is returned.
                if (IsProfileExists(userName))
                {
                    StoredCredential.Delete(userName, StoredCredentialType.Generic);
                    status = true;
                }
            }
            catch (Exception exception)
            {
                status = false;
                Log.WriteLine("ProfileManagerBase", "AddProfile", new string[] { userName, exception.Message });
            }

            return status;
        }

        /// <summary>
        /// Gets the SQL password for the given profile name 
        /// </summary>
        public static string GetSqlPassword(string profileName)
        {
            StoredCredential storedCredential = null;
            string password = string.Empty;
            string userName = string.Empty;
            string domain = string.Empty;

            // Follows the same load and decrypt path as GetNetworkCredential but returns the
            // password text itself; an empty string means the profile was missing or a step
            // failed.
            if (IsProfileExists(profileName))
            {
                try
                {
                    storedCredential = new StoredCredential(profileName, StoredCredentialType.Generic);
                    storedCredential.Load();
                    string InsecurePassword = null;

                    IntPtr insecurePasswordPtr = Marshal.SecureStringToBSTR(storedCredential.Password);
                    try
                    {
                        InsecurePassword = Marshal.PtrToStringBSTR(insecurePasswordPtr);
                        InsecurePassword = Cryptographer.AesDecrypt(InsecurePassword, ProfilePassPhrase, ProfileSaltValue, PasswordIterations, InitVector, KeySize);
                    }
                    finally
                    {
                        Marshal.FreeBSTR(insecurePasswordPtr);
                    }
                    GetUserAndDomainName(storedCredential.UserName, ref domain, ref userName);

                    password = InsecurePassword;
                }
                catch (Exception exception)
                {
                    Log.WriteLine("ProfileManagerBase", "GetNetworkCredential", new string[] { profileName, exception.Message });
                }
                finally
                {
                    if (storedCredential != null)
                    {
                        storedCredential.Dispose();
                        storedCredential = null;
                    }
                }
            }
            return password;
        }

        /// <summary>
        /// Pending account held in static fields for the whole process, as plain text. Each
        /// LazyAddProfile call overwrites the previous one, and CommitLazyAdd does not clear them.
        /// </summary>
        private static string lazyUserName = string.Empty;
        private static string lazyPassword = string.Empty;

        /// <summary>
        /// Adds the account to store lazyly. This method does not add the account to the credential store. Use CommitLazyAdd() method to add/update the account to the store. 
        /// </summary>
        public static void LazyAddProfile(string userName, string password)
        {
            lazyUserName = userName;
            lazyPassword = password;
        }


        public static bool CommitLazyAdd()
        {
            // An existing tagged profile gets its password updated; otherwise AddProfile runs,
            // which still returns false if an untagged credential already uses the name.
            if (IsProfileExists(lazyUserName))
            {
                return UpdateProfile(lazyUserName, lazyPassword);
            }
            else
            {
                return AddProfile(lazyUserName, lazyPassword);
            }
        }

        public static string LazyUserName
        {
            get
            {
                return lazyUserName;
            }
        }

        /// <summary>
        /// Builds credentials from the pending in-memory account without touching the store, so it
        /// works before CommitLazyAdd.
        /// </summary>
        public static ICredentials GetNetworkCredentialForLazyProfile()
        {
            string domain = string.Empty;
            string userName = string.Empty;

            GetUserAndDomainName(lazyUserName, ref domain, ref userName);

            if (string.IsNullOrEmpty(domain))
            {
                return new System.Net.NetworkCredential(lazyUserName, lazyPassword);
            }
            else
            {
                return new System.Net.NetworkCredential(userName, lazyPassword, domain);
            }
        }

        /// <summary>
        /// Splits a user name at its first backslash into domain and account. For example,
        /// "SALES\svc01" gives "SALES" and "svc01", and "A\B\C" gives "A" and "B\C". Names such as
        /// "svc01", "\svc01" and "SALES\" are not split, giving an empty domain and the whole
        /// trimmed name as the account.
        /// </summary>
        private static bool GetUserAndDomainName(string username, ref string domain, ref string accountName)
        {
            bool status = true;

            try
            {
                username = username.Trim();

                // Both branches below overwrite these, so on success the current user's domain and
                // name are never returned.
                domain = System.Environment.UserDomainName;
                accountName = System.Environment.UserName;

                if (username.Contains(@"\") && !username.EndsWith(@"\") && !username.StartsWith(@"\"))
                {
                    domain = username.Substring(0, username.IndexOf(@"\"));
                    accountName = username.Substring(username.IndexOf(@"\") + 1);
                }
                else
                {
                    domain = string.Empty;
                    accountName = username;
                }
            }
            catch (Exception ex)
            {
                // On a null name, Trim throws before any assignment, so the catch returns false
                // and leaves domain and account as the caller passed them.
                status = false;
                Log.WriteLine("TaskManagerBase", "GetUserAndDomainName", new string[] { ex.Message });
            }
            return status;
        }
    }
}
