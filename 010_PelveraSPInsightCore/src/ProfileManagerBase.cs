namespace Pelvera.SPInsight.Core
{
	#region Namespaces

	using System;
	using System.Net;
	using System.Security;
	using System.Collections.Generic;
	using System.Runtime.InteropServices;

	using Pelvera.Windows.Application.Logging;
	using Pelvera.Windows.Application.Text;
	using Pelvera.Windows.Management;
	
	#endregion

	/// <summary>
	/// Base class for stored profile operations.
	/// </summary>
	public class ProfileManagerBase
	{
		#region Constants
		
		/// <summary>
		/// These values must stay the same as when the profiles were saved; stored passwords are
		/// encrypted with them and cannot be decrypted after a change.
		/// </summary>
		private const string PassPhrase = "<PASS_PHRASE>";
		private const string SaltValue = "<SALT_VALUE>";
		private const int PasswordIterations = 1000;
		private const string InitVector = "<INIT_VECTOR_16>";
		private const int KeySize = 256;
		/// <summary>
		/// This description marks an entry as one of this tool's profiles. Entries in the store
		/// without it are ignored by every lookup here.
		/// </summary>
		private const string ProfileDescription = "Pelvera Stored Profile";

		#endregion Constants

		#region Variables

		/// <summary>
		/// Holds one pending profile in memory until CommitLazyAdd writes it to the store. A later
		/// LazyAddProfile call replaces it.
		/// </summary>
		private static string lazyUserName = String.Empty;
		private static string lazyPassword = String.Empty;
				
		#endregion Variables

		#region Base Methods
		
		/// <summary>
		/// Gets the network credentials to access SharePoint server for the given stored profile.
		/// </summary>
		/// <param name="profileName">Name of the stored profile.</param>
		/// <returns>The network credentials of the given profile. If the profile is not found in the store, local user credentials will be returned.</returns>
		public static ICredentials GetNetworkCredential(string profileName)
		{
			StoredCredential credential = null;
			// This is the fallback when the profile is missing or fails to load, so a failure
			// silently runs as the local user.
			ICredentials networkCredential = CredentialCache.DefaultCredentials;
			
			string userName = string.Empty;
			string domainName = string.Empty;

			if (ProfileManagerBase.IsProfileExists(profileName))
			{
				try
				{
					credential = new StoredCredential(profileName, StoredCredentialType.DomainPassword);
					credential.Load();
					string password;
					// The stored secret is ciphertext. It is copied out of the SecureString
					// through a BSTR, and that BSTR is freed in finally even if decryption throws.
					IntPtr pointer = Marshal.SecureStringToBSTR(credential.Password);
					try
					{
						password = Marshal.PtrToStringBSTR(pointer);
						password = Cryptographer.AesDecrypt(password, PassPhrase, SaltValue, PasswordIterations, InitVector, KeySize);
					}
					finally
					{
						Marshal.FreeBSTR(pointer);
					}
					string strUserName = credential.UserName;
					TaskManagerBase.GetUserAndDomainName(strUserName, out userName, out domainName);
					// Without a domain part the two-argument form is used, so no empty domain is
					// passed on.
					if (string.IsNullOrEmpty(domainName))
					{
						networkCredential = new NetworkCredential(userName, password);
					}
					else
					{
						networkCredential = new NetworkCredential(userName, password, domainName);
					}
				}	// try
				catch (Exception ex)
				{
					ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetNetworkCredential", new object[] { profileName, ex.Message });
				}	// catch
				finally
				{
					if (credential != null)
					{
						credential.Dispose();
						credential = null;
					}
				}	// finally
			}

			return networkCredential;
		}

		/// <summary>
		/// Verifies the profile exists in the store or not.
		/// </summary>
		/// <param name="profileName">Name of the profile.</param>
		/// <returns>True if the profile exists, otherwise, false.</returns>
		public static bool IsProfileExists(string profileName)
		{
			bool isExists = false;

			if (StoredCredential.Exists(profileName, StoredCredentialType.DomainPassword))
			{
				StoredCredential credential = null;
				try
				{
					credential = new StoredCredential(profileName, StoredCredentialType.DomainPassword);
					credential.Load();
					// An entry with the same target name but another description does not count as
					// a profile.
					isExists = String.Equals(credential.Description, ProfileDescription, StringComparison.InvariantCultureIgnoreCase);
				}	// try
				catch (Exception ex)
				{
					ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "IsProfileExists", new object[] { profileName, ex.Message });
				}	// catch
				finally
				{
					if (credential != null)
					{
						credential.Dispose();
						credential = null;
					}
				}	// finally
			}

			return isExists;
		}

		/// <summary>
		/// Gets the available profiles in the store.
		/// </summary>
		/// <returns>The profile names as array.</returns>
		public static string[] GetProfiles(bool includeLazyAddUser = false)
		{
			List<string> profiles = new List<string>();

			try
			{
				// The "*" filter enumerates every entry in the store, and only this tool's
				// domain-password entries are kept.
				using (StoredCredentialCache credentialCache = new StoredCredentialCache("*"))
				{
					foreach (StoredCredential credential in credentialCache)
					{
						if ((credential.Type == StoredCredentialType.DomainPassword) &&
						   (String.Equals(credential.Description, ProfileDescription, StringComparison.InvariantCultureIgnoreCase)))
						{
							profiles.Add(credential.TargetName);
						}
					}
				}

				// The pending lazy user is listed only when requested, not blank, and not already
				// stored, so names are never duplicated.
				if (includeLazyAddUser &&
					!String.IsNullOrWhiteSpace(LazyUserName) &&
					!profiles.Contains(LazyUserName))
				{
					profiles.Add(LazyUserName);
				}
			}
			catch (Exception ex)
			{
				// On failure, whatever names were gathered before the error are still returned.
				ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetProfiles", ex.Message);
			}

			profiles.TrimExcess();

			return profiles.ToArray();
		}

		/// <summary>
		/// Adds a new profile.
		/// </summary>
		/// <param name="userName">Name of the user in the format DOMAIN\Username.</param>
		/// <param name="password">The password.</param>
		/// <returns>True if succeeded, otherwise, false.</returns>
		public static bool AddProfile(string userName, string password)
		{
			SecureString securePassword = null;
			StoredCredential credential = null;
			bool isSucceeded = false;

			try
			{
				// Any existing entry with this name is deleted first, even one not created by this
				// tool, and then written fresh.
				if (StoredCredential.Exists(userName, StoredCredentialType.DomainPassword))
				{
					StoredCredential.Delete(userName, StoredCredentialType.DomainPassword);
				}

				// Checked again so the save runs only if the delete actually removed the entry.
				if (!StoredCredential.Exists(userName, StoredCredentialType.DomainPassword))
				{
					securePassword = new SecureString();
					// The password is encrypted before it reaches the store, so the stored secret
					// is the ciphertext and not the plain text.
					password = Cryptographer.AesEncrypt(password, PassPhrase, SaltValue, PasswordIterations, InitVector, KeySize);
					foreach (char passwordChar in password)
					{
						securePassword.AppendChar(passwordChar);
					}

					// The target name and the user name are both the given user name, so the
					// profile name is the account name.
					credential = new StoredCredential(userName, StoredCredentialType.DomainPassword, userName, securePassword, StoredCredentialPersistence.LocalComputer, ProfileDescription);
					credential.Save();
					isSucceeded = true;
				}
			}	// try
			catch (Exception ex)
			{
				isSucceeded = false;
				ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "AddProfile", new object[] { userName, ex.Message });
			}	// catch
			finally
			{
				if (credential != null)
				{
					credential.Dispose();
					credential = null;
				}

				if (securePassword != null)
				{
					securePassword.Dispose();
					securePassword = null;
				}
			}	// finally

			return isSucceeded;
		}

		/// <summary>
		/// Updates the profile.
		/// </summary>
		/// <param name="userName">Name of the user in the format DOMAIN\Username.</param>
		/// <param name="password">The password.</param>
		/// <returns>True if succeeded, otherwise, false.</returns>
		public static bool UpdateProfile(string userName, string password)
		{
			SecureString securePassword = null;
			StoredCredential credential = null;
			bool isSucceeded = false;

			// Only this tool's profiles are updated; for anything else the method returns false
			// without writing.
			if (ProfileManagerBase.IsProfileExists(userName))
			{
				try
				{
					credential = new StoredCredential(userName, StoredCredentialType.DomainPassword);
					credential.Load();

					securePassword = new SecureString();
					password = Cryptographer.AesEncrypt(password, PassPhrase, SaltValue, PasswordIterations, InitVector, KeySize);
					foreach (char passwordChar in password)
					{
						securePassword.AppendChar(passwordChar);
					}
					// Only the secret is replaced; the user name and description loaded above are
					// kept.
					credential.Password = securePassword;
					credential.Save();
					isSucceeded = true;
				}	// try
				catch (Exception ex)
				{
					isSucceeded = false;
					ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "UpdateProfile", new object[] { userName, ex.Message });
				}	// catch
				finally
				{
					if (credential != null)
					{
						credential.Dispose();
						credential = null;
					}

					if (securePassword != null)
					{
						securePassword.Dispose();
						securePassword = null;
					}
				}	// finally
			}

			return isSucceeded;
		}

		/// <summary>
		/// Removes the profile.
		/// </summary>
		/// <param name="userName">Name of the user in the format DOMAIN\Username.</param>
		/// <returns>True if succeeded, otherwise, false.</returns>
		public static bool RemoveProfile(string userName)
		{
			bool isSucceeded = false;

			try
			{
				// Only entries carrying the profile description are deleted. For others the method
				// returns false.
				if (ProfileManagerBase.IsProfileExists(userName))
				{
					StoredCredential.Delete(userName, StoredCredentialType.DomainPassword);
					isSucceeded = true;
				}	// if
			}	// try
			catch (Exception ex)
			{
				isSucceeded = false;
				// The log entry names AddProfile, so remove failures appear under that name in the
				// log.
				ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "AddProfile", new object[] { userName, ex.Message });
			}	// catch

			return isSucceeded;
		}

		/// <summary>
		/// Gets the sql password.
		/// </summary>
		/// <param name="profileName">Name of the profile.</param>
		/// <returns>The password of the profile.</returns>
		public static string GetSqlPassword(string profileName)
		{
			StoredCredential credential = null;
			string encryptedPassword = string.Empty;
			string userName = string.Empty;
			string domainName = string.Empty;

			if (ProfileManagerBase.IsProfileExists(profileName))
			{
				try
				{
					credential = new StoredCredential(profileName, StoredCredentialType.DomainPassword);
					credential.Load();
					string password;
					IntPtr pointer = Marshal.SecureStringToBSTR(credential.Password);
					try
					{
						password = Marshal.PtrToStringBSTR(pointer);
						// Despite the variable name below, the value returned is the decrypted
						// plain text. It is empty when the profile is missing or loading fails.
						password = Cryptographer.AesDecrypt(password, PassPhrase, SaltValue, PasswordIterations, InitVector, KeySize);
					}
					finally
					{
						Marshal.FreeBSTR(pointer);
					}
					string strUserName = credential.UserName;
					// The user and domain split is computed here, but its result is not used.
					TaskManagerBase.GetUserAndDomainName(strUserName, out userName, out domainName);
					encryptedPassword = password;					
				}	// try
				catch (Exception ex)
				{
					ErrorLog.ActiveErrorLogWriter.WriteToLog("ProfileManagerBase", "GetNetworkCredential", new object[] { profileName, ex.Message });
				}	// catch
				finally
				{
					if (credential != null)
					{
						credential.Dispose();
						credential = null;
					}
				}	// finally
			}

			return encryptedPassword;
		}

		#region Lazy Add

		/// <summary>
		/// Allow to lazy user to update the profiles.
		/// </summary>
		/// <param name="userName">Name of the user.</param>
		/// <param name="password">The password.</param>
		public static void LazyAddProfile(string userName, string password)
		{
			// Nothing is stored yet. The values stay only in memory until CommitLazyAdd runs.
			lazyUserName = userName;
			lazyPassword = password;
		}

		/// <summary>
		/// Commits the lazy add.
		/// </summary>
		/// <returns> Returns true if the updation was successful. </returns>
		public static bool CommitLazyAdd()
		{
			// An existing profile keeps its entry and only gets a new password; otherwise a new
			// entry is created.
			if (IsProfileExists(LazyUserName))
			{
				return UpdateProfile(LazyUserName, lazyPassword);
			}
			else
			{
				return AddProfile(LazyUserName, lazyPassword);
			}
		}

		/// <summary>
		/// Gets the lazy name of the user.
		/// </summary>
		/// <value> The name of the lazy user. </value>
		public static string LazyUserName
		{
			get
			{
				return lazyUserName;
			}
		}

		/// <summary>
		/// Gets the network credential for lazy profile.
		/// </summary>
		/// <returns> Gets the network credential for the newly updated user. </returns>
		public static ICredentials GetNetworkCredentialForLazyProfile()
		{
			string userName = String.Empty;
			string domainName = String.Empty;
			// When a domain is present, the short user name is used. Otherwise the name is passed
			// on unchanged.
			TaskManagerBase.GetUserAndDomainName(LazyUserName, out userName, out domainName);
			if (String.IsNullOrEmpty(domainName))
			{
				return new NetworkCredential(LazyUserName, lazyPassword);
			}
			else
			{
				return new NetworkCredential(userName, lazyPassword, domainName);
			}
		}

		#endregion

		#endregion Base Methods
	}
}
