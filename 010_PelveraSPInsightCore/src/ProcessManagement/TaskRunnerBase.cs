using System.Windows.Forms;
using System.Net;

using Pelvera.Windows.Application.Text;
using Pelvera.SharePoint.Remoting.RequestManagement;


namespace Pelvera.SPInsight.Core.ProcessManagement
{
	/// <summary>
	/// Represent the base class of the task to be executed
	/// </summary>
	public abstract class TaskRunnerBase
	{
		#region Construction

		/// <summary>
		/// Represent the base class of the task to be executed
		/// </summary>
		/// <param name="Url">The url of the site.</param>
		/// <param name="RequestManageServicesUrl">The url of the server in which SPInsight Remoting feature has been started/installed.</param>
		internal TaskRunnerBase(string Url, string RequestManageServicesUrl, string Domain, ICredentials Credentials, SPAuthenticationMode SPAuthenticationMode)
		{
			// Every field is assigned before Initialize, because the derived override reads them.
			Url_ = Url;
			RequestManageServicesUrl_ = RequestManageServicesUrl;
			Domain_ = Domain;
			Credentials_ = Credentials;
			// The active credentials start as the supplied ones and are kept as a separate field,
			// so a derived type can swap the active ones while Credentials_ keeps the originals.
			ActiveCredentials_ = Credentials;
			SPAuthenticationMode_ = SPAuthenticationMode;
			// Runs the derived override before the derived constructor body, so derived fields set
			// in that body are not yet assigned here.
			Initialize();
		}

		/// <summary>
		/// Skips Initialize and leaves all fields null, for derived types that set up state
		/// themselves.
		/// </summary>
		internal TaskRunnerBase()
		{
			
		}

		#endregion

		#region Fields

		private const string RemotingUri = "cn=Remoting,cn=ObjectModel,ou=ROM,O=Pelvera Software Systems,rt=RPC,rt=SOAP,rp=ManageRequest";

		private const string PassPhrase = "<pass-phrase>";

		private const string SaltValue = "<salt>";

		/// <summary>
		/// Iteration count, key size, salt, pass phrase and vector must match the party that
		/// decrypts, or the URI will not decrypt there.
		/// </summary>
		private const int PasswordIterations = 367;

		private const string InitVector = "<init-vector>";

		private const int KeySize = 256;
		
		protected string Url_;

		protected string RequestManageServicesUrl_;

		protected string ConnectionString_;

		protected string Domain_;

		protected ICredentials ActiveCredentials_;

        protected ICredentials Credentials_;

		protected SPAuthenticationMode SPAuthenticationMode_;

		/// <summary>
		/// TaskRunnerCore hands the task name, task type and user name to the constructor in its
		/// first three arguments; the task type is kept in the second.
		/// </summary>
		protected string TaskType
		{
			get { return RequestManageServicesUrl_; }
		}


		#endregion

		#region Protected methods

		internal abstract void Initialize();

		/// <summary>
		/// Gets the encrypted remoting URI.
		/// </summary>
		protected string getRemotingUri()
		{
			// The same inputs always give the same output, so the result is identical on every
			// call.
			return Cryptographer.AesEncrypt(RemotingUri, PassPhrase, SaltValue, PasswordIterations, InitVector, KeySize);
		}

		#endregion


	}
}
