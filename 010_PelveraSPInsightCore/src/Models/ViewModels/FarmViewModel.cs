/*
 * Builds a flat, labelled snapshot of a farm data model and compares two such snapshots. The
 * constructor copies each value from DataModels.Farm, but takes Compatiblity from
 * farm.GetCompatibility() rather than from a property. The DisplayName attributes supply the
 * labels that property-grid style views show. GetDifference checks all twelve properties and
 * returns the labels of those that differ; each label matches the attribute text where there is
 * one.
 */
using Pelvera.SPInsight.Core.Models.DataModels;
using System;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{

    public class FarmViewModel
    {
        /// <summary>
        /// Any exception while copying is caught and logged rather than rethrown, including a null
        /// farm, which fails on the first read. The object is still built: values assigned before
        /// the failure are kept, and the rest stay at their defaults (null strings, false,
        /// Guid.Empty).
        /// </summary>
        public FarmViewModel(Pelvera.SPInsight.Core.Models.DataModels.Farm farm)
        {
            try
            {
                this.Name = farm.Name;
                this.Id = farm.Id;
                this.CanBeRenamedWhenItIsRestored = farm.CanRenameOnRestore;
                this.CanUpgrade = farm.CanUpgrade;
                this.DaysBeforePasswordExpirationToSendEmail = farm.DaysBeforePasswordExpirationToSendEmail;
                this.DiskSizeRequired = farm.DiskSizeRequired;
                this.DisplayName = farm.DisplayName;
                // This is the only copy step that calls a method on the farm. If that call throws,
                // Compatiblity and every property assigned after it keep their defaults.
                this.Compatiblity = farm.GetCompatibility();
                this.PersistedFileChunkSize = farm.PersistedFileChunkSize;
                this.Status = farm.Status;
                this.TypeName = farm.TypeName;
                this.Version = farm.Version;
            }
            catch (Exception ex)
            {
                Pelvera.Windows.Application.Logging.ErrorLog.ActiveErrorLogWriter.WriteToLog("FarmViewModel", "FarmViewModel", ex);
            }
        }

        public string Name { get; set; }

        [System.ComponentModel.DisplayName("ID")]
        public Guid Id { get; set; }

        [System.ComponentModel.DisplayName("Can be renamed when it is restored")]
        public bool CanBeRenamedWhenItIsRestored { get; set; }

        [System.ComponentModel.DisplayName("Can upgrade")]
        public bool CanUpgrade { get; set; }

        [System.ComponentModel.DisplayName("Display name")]
        public string DisplayName { get; set; }

        [System.ComponentModel.DisplayName("Disk size required")]
        public string DiskSizeRequired { get; set; }

        [System.ComponentModel.DisplayName("Days before password expiration to send email")]
        public string DaysBeforePasswordExpirationToSendEmail { get; set; }

        public string Compatiblity { get; set; }

        [System.ComponentModel.DisplayName("File chunk size")]
        public string PersistedFileChunkSize { get; set; }

        public string Status { get; set; }

        [System.ComponentModel.DisplayName("Type Name")]
        public string TypeName { get; set; }

        public string Version { get; set; }
    }

    public static class FarmViewModelExtension
    {
        public delegate void FarmViewModelCallback(FarmViewModel siteSource);

        /// <summary>
        /// Compares all twelve properties with != and adds one label per difference, in
        /// alphabetical order of property name. For example, snapshots that differ only in Version
        /// and Status give Status, then Version, and identical snapshots give an empty list.
        /// Properties without an attribute use their own name as the label, spelled as it stands,
        /// so "Compatiblity" appears exactly so. Both arguments must be non-null.
        /// </summary>
        public static System.Collections.Generic.List<string> GetDifference(this FarmViewModel farmSource, FarmViewModel farmDestination)
        {
            System.Collections.Generic.List<string> nameOfDifferences = new System.Collections.Generic.List<string>();

            if (farmSource.CanBeRenamedWhenItIsRestored != farmDestination.CanBeRenamedWhenItIsRestored)
                nameOfDifferences.Add("Can be renamed when it is restored");

            if (farmSource.CanUpgrade != farmDestination.CanUpgrade)
                nameOfDifferences.Add("Can upgrade");

            if (farmSource.Compatiblity != farmDestination.Compatiblity)
                nameOfDifferences.Add("Compatiblity");

            if (farmSource.DaysBeforePasswordExpirationToSendEmail != farmDestination.DaysBeforePasswordExpirationToSendEmail)
                nameOfDifferences.Add("Days before password expiration to send email");

            if (farmSource.DiskSizeRequired != farmDestination.DiskSizeRequired)
                nameOfDifferences.Add("Disk size required");

            if (farmSource.DisplayName != farmDestination.DisplayName)
                nameOfDifferences.Add("Display name");

            if (farmSource.Id != farmDestination.Id)
                nameOfDifferences.Add("ID");

            if (farmSource.Name != farmDestination.Name)
                nameOfDifferences.Add("Name");

            if (farmSource.PersistedFileChunkSize != farmDestination.PersistedFileChunkSize)
                nameOfDifferences.Add("File chunk size");

            if (farmSource.Status != farmDestination.Status)
                nameOfDifferences.Add("Status");

            if (farmSource.TypeName != farmDestination.TypeName)
                nameOfDifferences.Add("Type Name");

            if (farmSource.Version != farmDestination.Version)
                nameOfDifferences.Add("Version");

            return nameOfDifferences;
        }
    }
}
