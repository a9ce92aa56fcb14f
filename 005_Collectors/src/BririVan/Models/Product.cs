using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Xml.Serialization;


namespace BririVan.Models
{
    public static class Product
    {
        public static string ApplicationName = "Dockit SharePoint Manager Service";
        public static string ShortName = "Dockit SharePoint Manager Service";
        public static string FullName = "Dockit SharePoint Manager Service";


        //To check whether the Evaluation is started or not
        public static EvalTypeEnum EvalType;
        public static bool IsEvalPeriodStarted;
        /// <summary>
        /// While this is true, HealthDataCollector skips every heartbeat broadcast.
        /// </summary>
        public static bool IsEvalPeriodExpired;

        public static string LicenseType;
        public static string LicenseDescription;
        public static string LicenseDisplayName;
        public static string LicenseEdition;
        public static string CustomerName;
        public static string ValidFromDisplayName;
        public static string ValidFromDate;
        public static string ValidUntilDate;
        public static string ValidUntilDisplayName;

        //To denote which is the nth day of the evaluation as like 1st day, 2nd day...
        public static string EvalNthDay;
        public static string EvalTotalPeriod;
        public static string EvalMessage;


        public static string Name;
        public static string Version;

        public static string EvalDayOnMessage;

        public static string CopyRight;

        public static string EvalUrl;
        public static string DecryptedEvalUrl;
        public static string shortVersion;

        public static void InitializeProductInfo(string productName, string productShortName, string productFullName, string productVersion)
        {
            Name = productName;
            ShortName = productShortName;
            FullName = productFullName;
            Version = productVersion;
            CopyRight = "Copyright © 2016 Northwind Traders. All rights reserved.";
            Contact = "Email: support@northwind.example" + "   " + "Web: www.northwind.example";
        }

        public static void InitializeProductInfo(FileVersionInfo versionInfo)
        {
            // With a null versionInfo nothing changes, Contact included.
            if (versionInfo != null)
            {
                Version = string.Format("{0}.{1}.{2}.{3}", versionInfo.ProductMajorPart, versionInfo.ProductMinorPart, (versionInfo.ProductBuildPart) != 0 ? versionInfo.ProductBuildPart : 0, (versionInfo.ProductPrivatePart) != 0 ? versionInfo.ProductPrivatePart : 0);

                shortVersion = versionInfo.ProductMajorPart.ToString();
                CopyRight = versionInfo.LegalCopyright;

                Contact = "Email: support@northwind.example" + "   " + "Web: www.northwind.example";
            }
        }
        public enum EvalTypeEnum { Expired, Eval, Full, NFRLicense, MultiServer, Consulting, None };

        public static string Contact;

    }
}
