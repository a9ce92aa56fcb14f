/*
 * Wraps one service record in a display model whose properties are all strings, then offers a
 * property-by-property comparison of two such models. The constructor copies eleven values and
 * writes any exception to the error log. GetDifference checks every one of those eleven properties
 * and returns the labels of the ones that differ. The labels match the DisplayName text where one
 * is set and the property name elsewhere, so they can be matched to grid headers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SharePoint.Remoting;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class ServiceViewModel
    {
        /// <summary>
        /// A null service throws on the first read and is only logged, so the caller gets a model
        /// with every property null.
        /// </summary>
        public ServiceViewModel(Service service)
        {
            try
            {
                TypeName = service.TypeName;
                Name = service.Name;
                ApplicationCount = service.ApplicationCount;
                CanUpgrade = service.CanUpgrade;
                DisplayName = service.DisplayName;
                InstancesCount = service.InstancesCount;
                IsBackwardsCompatible = service.IsBackwardsCompatible;
                NeedsUpgrade = service.NeedsUpgrade;
                Required = service.Required;
                Status = service.Status;
                Version = service.Version;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ServiceViewModel", "ServiceViewModel", ex);
            }
        }

        public string Name { get; set; }

        [DisplayName("Display name")]
        public string DisplayName { get; set; }

        /// <summary>
        /// Both counts are held as strings, so they are shown and compared as text rather than as
        /// numbers.
        /// </summary>
        [DisplayName("Application count")]
        public string ApplicationCount { get; set; }

        [DisplayName("Can upgrade")]
        public string CanUpgrade { get; set; }

        [DisplayName("Instances count")]
        public string InstancesCount { get; set; }

        [DisplayName("Is backward compatible")]
        public string IsBackwardsCompatible { get; set; }

        [DisplayName("Needs upgrade")]
        public string NeedsUpgrade { get; set; }

        public string Required { get; set; }

        public string Status { get; set; }

        [DisplayName("Type name")]
        public string TypeName { get; set; }

        public string Version { get; set; }
    }

    public static class ServiceViewModelExtension
    {
        public delegate void ServiceViewModelCallback(ServiceViewModel serviceSource);

        /// <summary>
        /// Returns an empty list when the two models agree. The labels follow the order of the
        /// checks below, not the order in which the properties are declared: "Is backward
        /// compatible" comes before "Instances count". A null model throws when its first property
        /// is read.
        /// </summary>
        public static List<string> GetDifference(this ServiceViewModel serviceOrigin, ServiceViewModel serviceDestination)
        {
            List<string> diff = new List<string>();


            if (serviceOrigin.Name != serviceDestination.Name)
            {
                diff.Add("Name");
            }

            if (serviceOrigin.DisplayName != serviceDestination.DisplayName)
            {
                diff.Add("Display name");
            }

            // This is a text comparison, so an ApplicationCount of "3" against "03" is reported as
            // "Application count" even though the numbers are equal, and null against "" is
            // reported too.
            if (serviceOrigin.ApplicationCount != serviceDestination.ApplicationCount)
            {
                diff.Add("Application count");
            }

            if (serviceOrigin.CanUpgrade != serviceDestination.CanUpgrade)
            {
                diff.Add("Can upgrade");
            }

            if(serviceOrigin.IsBackwardsCompatible != serviceDestination.IsBackwardsCompatible)
            {
                diff.Add("Is backward compatible");
            }

            if(serviceOrigin.NeedsUpgrade != serviceDestination.NeedsUpgrade)
            {
                diff.Add("Needs upgrade");
            }

            if(serviceOrigin.InstancesCount != serviceDestination.InstancesCount)
            {
                diff.Add("Instances count");
            }

            if(serviceOrigin.Required != serviceDestination.Required)
            {
                diff.Add("Required");
            }

            if(serviceOrigin.Status != serviceDestination.Status)
            {
                diff.Add("Status");
            }

            if(serviceOrigin.TypeName != serviceDestination.TypeName)
            {
                diff.Add("Type name");
            }

            if(serviceOrigin.Version != serviceDestination.Version)
            {
                diff.Add("Version");
            }

            return diff;
        }
    }
}
