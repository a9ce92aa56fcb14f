/*
 * Flattens one ReportSiteCollectionWorkflowTemplates record into a view row whose DisplayName
 * attributes supply readable column labels. The constructor copies six fields when the record is
 * non-null. With null input the strings stay null and the two counts stay 0. Any exception during
 * copying is dropped, leaving later fields at their defaults.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSiteCollectionWorkflowTemplatesView
    {
        public ReportSiteCollectionWorkflowTemplatesView(ReportSiteCollectionWorkflowTemplates siteCollTemplate)
        {
            try
            {
                if (siteCollTemplate != null)
                {
                    this.Web_Application = siteCollTemplate.Web_Application;
                    this.Site_URL = siteCollTemplate.Site_URL;
                    this.Workflow_Template_Name = siteCollTemplate.Workflow_Template_Name;
                    this.Description = siteCollTemplate.Description;
                    this.Associations = siteCollTemplate.Associations;
                    this.In_Progress = siteCollTemplate.In_Progress;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web Application")]
        public string Web_Application { get; set; }

        [DisplayName("Site URL")]
        public string Site_URL { get; set; }

        [DisplayName("Workflow Template Name")]
        public string Workflow_Template_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        /// <summary>
        /// Associations and In_Progress are the only int properties here, so they default to 0
        /// rather than null when nothing is copied.
        /// </summary>
        [DisplayName("Associations")]
        public int Associations { get; set; }

        [DisplayName("In Progress")]
        public int In_Progress { get; set; }
    }
}
