/*
 * Holds process-wide product, licence and evaluation details as static fields and properties, with
 * no instance state. InitializeProductInfo fills the identity fields, either from explicit strings
 * or from file version data. Other code, such as the licence check, writes the licence and
 * evaluation fields afterwards, so readers see whatever was last assigned. The current user's
 * security identifier is resolved once and reused to build a per-user local hub address and a
 * per-user file name under the common application data folder.
 */
using System;
using System.Diagnostics;
using System.Windows.Forms;
using System.Security;

namespace Pelvera.SPInsight.Core.Common
{
    public class Product
    {
        /// <summary>
        /// HubUrl reads this on every call, so assigning a new port changes every address built
        /// afterwards.
        /// </summary>
        public static int HubPortNumber = 8080;

        private static string _applicationName;
        private static string _commonAppDataPath;
        private static string _editionName;
        private static string _JetTextDelimiter;

        /// <summary>
        /// Resolves the identifier only on the first access to UserSid and caches it for the life
        /// of the process. Lazy&lt;T&gt; in its default mode runs the factory once, even when
        /// several threads ask at the same time. Any exception, including a null User, falls back
        /// to the literal all, as does a blank value, so callers always get a non-empty string.
        /// </summary>
        static Lazy<string> UserSIDLazyInstance = new Lazy<string>(() =>
        {
            string userSId = string.Empty;
            try
            {
                System.Security.Principal.WindowsIdentity mWinIdentity = System.Security.Principal.WindowsIdentity.GetCurrent();
                if (mWinIdentity != null)
                {
                    userSId = mWinIdentity.User.Value;
                }
            }
            catch (Exception ex)
            {
                userSId = string.Empty;
            }

            if (string.IsNullOrWhiteSpace(userSId))
            {
                return "all";
            }
            else
            {
                return userSId;
            }
        });

        public static string UserSid
        {
            get
            {
                return UserSIDLazyInstance.Value;
            }
        }

        public static string HubUrl
        {
            get
            {
                // Builds a loopback address from the current HubPortNumber and UserSid, with the
                // identifier as a path segment ahead of a fixed last segment. When the identifier
                // cannot be resolved, every such user falls back to all and shares the same path.
                return string.Format("http://localhost:{0}/{1}/SPInsight", HubPortNumber, UserSid);
            }
        }

        public static string HubFileName
        {
            get
            {
                // For example, an identifier S-1-5-21-1-2-3-1001 gives S-1-5-21-1-2-3-1001.txt,
                // and the fallback gives all.txt.
                return string.Format("{0}.txt", UserSid);
            }
        }

        public static string HubFilePath
        {
            get
            {
                // Combines with TaskManagerBase.CommonAppDataPath, not with this class's
                // CommonAppDataPath property, so setting that property does not change this path.
                return System.IO.Path.Combine(TaskManagerBase.CommonAppDataPath, HubFileName);
            }
        }

        public static string ApplicationName
        {
            get
            {
                return _applicationName;
            }
            set
            {
                _applicationName = value;
            }
        }

        public static string CommonAppDataPath
        {
            get
            {
                return _commonAppDataPath;
            }
            set
            {
                _commonAppDataPath = value;
            }
        }


        public static string Contact;


        public static string CopyRight;


        public static string CustomerName;


        public static string DBVersion;


        public static string EvalDayOnMessage;


        public static string EvalMessage;


        public static string EvalNthDay;


        public static string EvalTotalPeriod;


        public static EvalTypeEnum EvalType;


        public static string FullName;


        public static bool IsEvalPeriodExpired;


        public static bool IsEvalPeriodStarted;


        public static bool IsX64Edition;


        public static string LicenseCount;


        public static string LicenseDescription;


        public static string LicenseDisplayName;


        public static string LicenseEdition;


        public static string LicenseType;


        public static string Name;


        public static string ShortName;


        public static string ValidFromDate;
        public static string ValidFromDisplayName;


        public static string ValidUntilDate;
        public static string ValidUntilDisplayName;


        public static string Version;
        public static string shortVersion;


        public static int RecordCount;
        /// <summary>
        /// Default limit. CheckEval replaces it with RecordCount whenever the licence reports a
        /// positive records limit, and leaves it unchanged otherwise.
        /// </summary>
        public static int MinRecordCount = 500;


        public static string EditionName
        {
            get
            {
                return _editionName;
            }
            set
            {
                _editionName = value;
            }
        }


        public static string JetTextDelimiter
        {
            get
            {
                return _JetTextDelimiter;
            }
            set
            {
                _JetTextDelimiter = value;
            }
        }


        public static void InitializeProductInfo(string productName, string productShortName, string productFullName, string productVersion)
        {
            Name = productName;
            ShortName = productShortName;
            FullName = productFullName;
            Version = productVersion;
            CopyRight = "Copyright © 2016 Pelvera Software Systems Private Limited. All rights reserved.";
            Contact = "Email: support@softwarevendor.example   Web: www.softwarevendor.example";
        }

        public static void InitializeProductInfo(FileVersionInfo versionInfo)
        {
            // A null argument leaves every field unchanged rather than clearing it.
            if (versionInfo != null)
            {
                Name = versionInfo.ProductName;
                // ShortName takes the same ProductName value as Name, so both names match when
                // this overload is used.
                ShortName = versionInfo.ProductName;
                FullName = versionInfo.FileDescription;
                Version = string.Format("{0}.{1}.{2}.{3}", versionInfo.ProductMajorPart, versionInfo.ProductMinorPart, versionInfo.ProductBuildPart == 0 ? 0 : versionInfo.ProductBuildPart, versionInfo.ProductPrivatePart == 0 ? 0 : versionInfo.ProductPrivatePart);
                shortVersion = versionInfo.ProductMajorPart.ToString();
                CopyRight = versionInfo.LegalCopyright;
                Contact = "Email: support@softwarevendor.example   Web: www.softwarevendor.example";
            }
        }
    }
}
