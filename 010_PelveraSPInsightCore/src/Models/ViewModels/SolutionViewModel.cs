/*
 * Presents a deployed solution record, from either a farm-level or a site-collection-level source,
 * as one display type so both kinds can be shown and compared the same way. Two constructors copy
 * the same nineteen members from their own data models. Each logs failures under its own method
 * label and does not rethrow. The GetDifference extension then compares two instances field by
 * field and returns the labels of those that differ, in a fixed order.
 */
using System;
using System.ComponentModel;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class SolutionViewModel
    {
        #region Constructor
        /// <summary>
        /// A null solution throws NullReferenceException on the first read, which is logged; string
        /// properties stay null and both Guid properties stay Guid.Empty. A getter failure partway
        /// leaves the earlier members set.
        /// </summary>
        public SolutionViewModel(FarmSolution solution)
        {
            try
            {
                Name = solution.Name;
                Id = solution.Id;
                Deployed = solution.Deployed;
                DeployedServers = solution.DeployedServers;
                DeployedServersCount = solution.DeployedServersCount;
                DeployedWebApplicationsCount = solution.DeployedWebApplicationsCount;
                DeploymentState = solution.DeploymentState;
                DisplayName = solution.DisplayName;
                IsWebPartPackage = solution.IsWebPartPackage;
                JobExist = solution.JobExist;
                JobStatus = solution.JobStatus;
                LanguagePacksCount = solution.LanguagePacksCount;
                LastOperationDetails = solution.LastOperationDetails;
                LastOperationEndTime = solution.LastOperationEndTime;
                LastOperationResult = solution.LastOperationResult;
                SolutionId = solution.SolutionId;
                Status = solution.Status;
                TypeName = solution.TypeName;
                Version = solution.Version;
            }

            catch (Exception ex)
            {
                // Both constructors share the class name, so the method label
                // "SolutionViewModel(Farm)" tells log readers which one failed.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SolutionViewModel", "SolutionViewModel(Farm)", ex);
            }
        }

        /// <summary>
        /// Same member list and order as the farm constructor. A member added to one must be added
        /// to the other for both sources to fill the same properties.
        /// </summary>
        public SolutionViewModel(SiteCollectionSolution solution)
        {
            try
            {
                Name = solution.Name;
                Id = solution.Id;
                Deployed = solution.Deployed;
                DeployedServers = solution.DeployedServers;
                DeployedServersCount = solution.DeployedServersCount;
                DeployedWebApplicationsCount = solution.DeployedWebApplicationsCount;
                DeploymentState = solution.DeploymentState;
                DisplayName = solution.DisplayName;
                IsWebPartPackage = solution.IsWebPartPackage;
                JobExist = solution.JobExist;
                JobStatus = solution.JobStatus;
                LanguagePacksCount = solution.LanguagePacksCount;
                LastOperationDetails = solution.LastOperationDetails;
                LastOperationEndTime = solution.LastOperationEndTime;
                LastOperationResult = solution.LastOperationResult;
                SolutionId = solution.SolutionId;
                Status = solution.Status;
                TypeName = solution.TypeName;
                Version = solution.Version;

            }

            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SolutionViewModel", "SolutionViewModel(SiteCollection)", ex);
            }
        }
        #endregion Constructor

        #region Public Properties
        /// <summary>
        /// Name, Deployed, Status and Version have no DisplayName, so attribute-based labelling
        /// falls back to the property name; GetDifference likewise uses the bare property names for
        /// them.
        /// </summary>
        public string Name { get; set; }

        [DisplayName("Display name")]
        public string DisplayName { get; set; }

        /// <summary>
        /// Id and SolutionId are Guids, not strings: they default to Guid.Empty and are never null.
        /// Two objects whose constructors both failed therefore compare equal on them.
        /// </summary>
        [DisplayName("ID")]
        public Guid Id { get; set; }

        public string Deployed { get; set; }

        /// <summary>
        /// Counts, dates and flags here are strings, so GetDifference treats "5" and "05" as
        /// different values.
        /// </summary>
        [DisplayName("Deployed servers count")]
        public string DeployedServersCount { get; set; }

        [DisplayName("Deployed servers")]
        public string DeployedServers { get; set; }

        [DisplayName("Deployed Web applications count")]
        public string DeployedWebApplicationsCount { get; set; }

        [DisplayName("Deployment state")]
        public string DeploymentState { get; set; }

        [DisplayName("Is Web Part package")]
        public string IsWebPartPackage { get; set; }

        [DisplayName("Solution ID")]
        public Guid SolutionId { get; set; }

        [DisplayName("Job exist")]
        public string JobExist { get; set; }

        [DisplayName("Job status")]
        public string JobStatus { get; set; }

        [DisplayName("Language packs count")]
        public string LanguagePacksCount { get; set; }

        [DisplayName("Last operation details")]
        public string LastOperationDetails { get; set; }

        [DisplayName("Last operation EndTime")]
        public string LastOperationEndTime { get; set; }

        [DisplayName("Last operation result")]
        public string LastOperationResult { get; set; }

        public string Status { get; set; }

        [DisplayName("Type Name")]
        public string TypeName { get; set; }

        public string Version { get; set; }
        #endregion Public Properties
    }


    public static class SolutionViewModelExtension
    {
        /// <summary>
        /// Callback signature taking one SolutionViewModel and returning nothing.
        /// </summary>
        public delegate void SolutionViewModelExtensionCallback(SolutionViewModel solutionSource);
        /// <summary>
        /// Compares all nineteen properties with !=. For strings that is case-sensitive value
        /// equality with null equal to null; for the Guids it is value equality. Labels match the
        /// DisplayName text where one exists. Example: origin Version "1.0" and destination "1.1",
        /// with DeploymentState also differing, gives ["Deployment state", "Version"] in check
        /// order. A null argument throws NullReferenceException.
        /// </summary>
        public static List<String> GetDifference(this SolutionViewModel solutionOrigin, SolutionViewModel solutionDestination)
        {
            List<string> diffrence = new List<string>();
            if (solutionOrigin.Name != solutionDestination.Name)
                diffrence.Add("Name");
            if (solutionOrigin.DisplayName != solutionDestination.DisplayName)
                diffrence.Add("Display name");
            if (solutionOrigin.Id != solutionDestination.Id)
                diffrence.Add("ID");
            if (solutionOrigin.Deployed != solutionDestination.Deployed)
                diffrence.Add("Deployed");
            if (solutionOrigin.DeployedServersCount != solutionDestination.DeployedServersCount)
                diffrence.Add("Deployed servers count");
            if (solutionOrigin.DeployedServers != solutionDestination.DeployedServers)
                diffrence.Add("Deployed servers");
            if (solutionOrigin.DeployedWebApplicationsCount != solutionDestination.DeployedWebApplicationsCount)
                diffrence.Add("Deployed Web applications count");
            if (solutionOrigin.DeploymentState != solutionDestination.DeploymentState)
                diffrence.Add("Deployment state");
            if (solutionOrigin.IsWebPartPackage != solutionDestination.IsWebPartPackage)
                diffrence.Add("Is Web Part package");
            // SolutionId is checked separately from Id, so two solutions with the same Id but a
            // different SolutionId still report "Solution ID".
            if (solutionOrigin.SolutionId != solutionDestination.SolutionId)
                diffrence.Add("Solution ID");
            if (solutionOrigin.JobExist != solutionDestination.JobExist)
                diffrence.Add("Job exist");
            if (solutionOrigin.JobStatus != solutionDestination.JobStatus)
                diffrence.Add("Job status");
            if (solutionOrigin.LanguagePacksCount != solutionDestination.LanguagePacksCount)
                diffrence.Add("Language packs count");
            if (solutionOrigin.LastOperationDetails != solutionDestination.LastOperationDetails)
                diffrence.Add("Last operation details");
            // LastOperationEndTime is compared as text, so the same instant formatted two ways
            // counts as a change.
            if (solutionOrigin.LastOperationEndTime != solutionDestination.LastOperationEndTime)
                diffrence.Add("Last operation EndTime");
            if (solutionOrigin.LastOperationResult != solutionDestination.LastOperationResult)
                diffrence.Add("Last operation result");
            if (solutionOrigin.Status != solutionDestination.Status)
                diffrence.Add("Status");
            if (solutionOrigin.TypeName != solutionDestination.TypeName)
                diffrence.Add("Type Name");
            if (solutionOrigin.Version != solutionDestination.Version)
                diffrence.Add("Version");

            return diffrence;
        }
    }
}
