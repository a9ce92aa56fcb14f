using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;

using Pelvera.Windows.Management;
using Pelvera.Windows.Application.Text;
using System.Runtime.InteropServices;
using System.Security;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core
{
    /// <summary>
    /// Manages credential profiles kept in the stored credential cache.
    /// </summary>
    public class ProfileManager
    {
        #region Fields
        /// <summary>
        /// AesEncrypt and AesDecrypt must get the same six values. Changing any of them leaves
        /// passwords that are already stored unreadable by GetNetworkCredential.
        /// </summary>
        const string PROFILESECURE = "<profile-passphrase>";
        const string STOREDCREDENTIAL = "storedcredential";
        const int PASSCOUNT = 1000;
        const string INITVECTOR = "2!@3e#$m%^&n*()!";
        const int KEYSIZE = 256;
        const string VYAPPROFILE = "Pelvera Stored Profile";
        #endregion

        #region GetNetworkCredential
        /// <summary>
        /// Returns the process default credentials when the profile does not exist, or when loading
        /// or decrypting fails. Failures are logged, not thrown.
        /// </summary>
        public ICredentials GetNetworkCredential(string profileName)
        {
            StoredCredential profile = null;
            ICredentials nw = CredentialCache.DefaultCredentials;
            string _userName = null;
            string _password = null;
            string _domain = "";
            if (this.IsProfileExists(profileName))
            {
                try
                {
                    profile = new StoredCredential(profileName, StoredCredentialType.DomainPassword);
                    profile.Load();

                    // The stored password holds the encrypted text, so it is copied out as a plain
                    // string before it is decrypted.
                    IntPtr pword = Marshal.SecureStringToBSTR(profile.Password);
                    _password = Marshal.PtrToStringBSTR(pword);
                    _password = Cryptographer.AesDecrypt(_password, PROFILESECURE, STOREDCREDENTIAL, PASSCOUNT, INITVECTOR, KEYSIZE);

                    string _tempuser = profile.UserName;
                    // When the stored name contains the separator, the text before it becomes the
                    // domain. Otherwise the domain stays empty.
                    if (_tempuser.Contains(@"\\"))
                    {
                        _domain = _tempuser.Substring(0, _tempuser.IndexOf(@"\\"));
                        _userName = _tempuser.Substring(_tempuser.IndexOf(@"\\") + 1);
                    }
                    else
                    {
                        _userName = _tempuser;
                    }
                    nw = new NetworkCredential(_userName, _password, _domain);
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetNetworkCredential", new object[] { profileName, ex.Message });
                }
                finally
                {
                    if (profile != null)
                    {
                        profile.Dispose();
                        profile = null;
                    }
                }
            }
            return nw;
        }
        #endregion

        #region IsProfileExists
        /// <summary>
        /// Returns true only when a DomainPassword entry with this target exists, loads, and has
        /// the VYAPPROFILE description, ignoring case. Load errors are logged and give false.
        /// </summary>
        public bool IsProfileExists(string profileName)
        {
            bool status = false;

            if (StoredCredential.Exists(profileName, StoredCredentialType.DomainPassword))
            {
                StoredCredential getcred = null;
                try
                {
                    getcred = new StoredCredential(profileName, StoredCredentialType.DomainPassword);
                    getcred.Load();
                    status = string.Equals(getcred.Description, VYAPPROFILE, StringComparison.InvariantCultureIgnoreCase);
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "IsProfileExists", new object[] { profileName, ex.Message });
                }
                finally
                {
                    if (getcred != null)
                    {
                        getcred.Dispose();
                        getcred = null;
                    }
                }
            }
            return status;
        }
        #endregion

        #region GetProfiles
        /// <summary>
        /// Walks every stored credential (the "*" filter) and keeps the target names of profile
        /// entries. On failure, the names gathered before the error are still returned. It never
        /// returns null.
        /// </summary>
        public string[] GetProfiles()
        {
            List<string> profileList = new List<string>();
            try
            {
                using (StoredCredentialCache globalCache = new StoredCredentialCache("*"))
                {
                    foreach (StoredCredential cred in globalCache)
                    {
                        if (cred.Type == StoredCredentialType.DomainPassword && string.Equals(cred.Description, VYAPPROFILE, StringComparison.InvariantCultureIgnoreCase))
                        {
                            profileList.Add(cred.TargetName);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetProfiles", ex.Message);
            }
            profileList.TrimExcess();
            return profileList.ToArray();
        }
        #endregion

        #region AddProfile
        /// <summary>
        /// The user name is used as both the target name and the user name. Returns false without
        /// writing if any DomainPassword entry of that name exists, even one that is not a profile.
        /// </summary>
        public bool AddProfile(string userName, string password)
        {
            SecureString secPassWord = null;
            StoredCredential profile = null;
            bool status = false;

            try
            {
                if (!StoredCredential.Exists(userName, StoredCredentialType.DomainPassword))
                {
                    secPassWord = new SecureString();

                    // Only the encrypted text goes into the SecureString, so the store holds
                    // ciphertext and not the password.
                    password = Cryptographer.AesEncrypt(password, PROFILESECURE, STOREDCREDENTIAL, PASSCOUNT, INITVECTOR, KEYSIZE);
                    foreach (char c in password)
                    {
                        secPassWord.AppendChar(c);
                    }

                    profile = new StoredCredential(userName, StoredCredentialType.DomainPassword, userName, secPassWord, StoredCredentialPersistence.LocalComputer, VYAPPROFILE);
                    profile.Save();
                    status = true;
                }
            }
            catch (Exception ex)
            {
                status = false;
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManager", "AddProfile()", ex.Message);
            }
            finally
            {
                if (profile != null)
                {
                    profile.Dispose();
                    profile = null;
                }
                if (secPassWord != null)
                {
                    secPassWord.Dispose();
                    secPassWord = null;
                }
            }
            return status;
        }     
        #endregion

        #region UpdateProfile
        /// <summary>
        /// Only entries that IsProfileExists accepts are updated. For any other name, the method
        /// returns false.
        /// </summary>
        public bool UpdateProfile(string userName, string password)
        {
            SecureString secPassWord = null;
            StoredCredential profile = null;
            bool status = false;

            if (this.IsProfileExists(userName))
            {
                try
                {
                    profile = new StoredCredential(userName, StoredCredentialType.DomainPassword);
                    profile.Load();
                    secPassWord = new SecureString();

                    password = Cryptographer.AesEncrypt(password, PROFILESECURE, STOREDCREDENTIAL, PASSCOUNT, INITVECTOR, KEYSIZE);
                    foreach (char c in password)
                    {
                        secPassWord.AppendChar(c);
                    }

                    profile.Password = secPassWord;
                    profile.Save();
                    status = true;
                }
                catch (Exception ex)
                {
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManager", "UpdateProfile()", ex.Message);
                }
            }
            return status;
        }
        #endregion

        #region Remove
        /// <summary>
        /// Deletes by name whatever the entry's description is. It returns false only when Delete
        /// throws.
        /// </summary>
        public bool Remove(string profileName)
        {
            bool status = true;
            try
            {
                StoredCredential.Delete(profileName, StoredCredentialType.DomainPassword);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerDialog", "Remove", ex.Message);
                status = false;
            }
            return status;
        }
        #endregion

        #region SwitchContext
        /// <summary>The url of the site context the profiles are used for now.</summary>
        public static string CurrentContext { get; private set; }

        /// <summary>
        /// Makes the site context an agent reported the current one; an empty context leaves the
        /// current one as it is.
        /// </summary>
        public static System.Threading.Tasks.Task SwitchContext(string contextUrl)
        {
            return System.Threading.Tasks.Task.Run(() =>
            {
                if (!string.IsNullOrEmpty(contextUrl))
                {
                    CurrentContext = contextUrl;
                }
            });
        }
        #endregion
    }
}
