/*
 * Builds a request token by handing a fixed directory-style text and fixed key-derivation settings
 * to Cryptographer.AesEncrypt, so every call passes identical inputs.
 */
using Pelvera.Windows.Application.Text;

namespace Pelvera.SPInsight.Pages
{
    public class RequestParityProvider
    {
        private const string ParityText = "cn=Remoting,cn=ObjectModel,ou=ROM,O=Pelvera Software Systems,rt=RPC,rt=SOAP,rp=ManageRequest";
        private const string PassPhrase = "PASSPHRASE_PLACEHOLDER";
        private const string SaltValue = "SALT_PLACEHOLDER";
        private const short PasswordIterations = 367;
        private const string InitVector = "IV_PLACEHOLDER16";
        private const short KeySize = 256;

        /// <summary>
        /// Static and stateless, so callers need no instance and can call it repeatedly.
        /// </summary>
        public static string GetRequestParity()
        {
            return Cryptographer.AesEncrypt(ParityText, PassPhrase, SaltValue, PasswordIterations, InitVector, KeySize);
        }
    }
}
