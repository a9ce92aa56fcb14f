/*
 * Builds a request token by AES-encrypting one fixed identity string with the constants below,
 * through the shared Cryptographer helper.
 */
namespace Pelvera.SPInsight.Core
{
    internal class RemotingRequest
    {
        #region variables

        private const string RequestIdentity = "cn=Remoting,cn=ObjectModel,ou=ROM,O=Pelvera Software Systems,rt=RPC,rt=SOAP,rp=ManageRequest";
        private const string PassPhrase = "<PASS_PHRASE>";
        private const string SaltValue = "<SALT_VALUE>";
        /// <summary>
        /// This iteration count differs from the 1000 used in ProfileManagerBase, so the two
        /// classes' constant sets are independent.
        /// </summary>
        private const short PasswordIterations = 367;
        private const string InitVector = "<INIT_VECTOR_16>";
        private const short KeySize = 256;

        #endregion variables

        #region Public methods

        /// <summary>
        /// Exceptions from the encryption reach the caller, since nothing here catches or logs
        /// them.
        /// </summary>
        public static string GetRequestParity()
        {
            return Pelvera.Windows.Application.Text.Cryptographer.AesEncrypt(RemotingRequest.RequestIdentity, RemotingRequest.PassPhrase, RemotingRequest.SaltValue, RemotingRequest.PasswordIterations, RemotingRequest.InitVector, RemotingRequest.KeySize);
        }

        #endregion Public methods
    }
}
