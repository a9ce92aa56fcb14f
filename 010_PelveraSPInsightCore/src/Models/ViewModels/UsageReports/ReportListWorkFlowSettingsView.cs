/*
 * Copies one list workflow-settings record into a flat object whose properties carry display
 * labels. The sole constructor reads fourteen values from the data-model record and stores them
 * unchanged in same-named properties, with no formatting or conversion. The labels come from
 * DisplayName attributes, which are exposed through component metadata
 * (PropertyDescriptor.DisplayName) rather than taken from the property names.
 */
using Pelvera.SPInsight.Core.Models.DataModels.UsageReports;
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.UsageReports
{
    public class ReportListWorkFlowSettingsView
    {
        public ReportListWorkFlowSettingsView(ReportListWorkflowSettings listWork)
        {
            // Any exception raised while reading the record is caught and discarded. Properties
            // assigned before the failure keep their values, and the rest stay at their defaults.
            try
            {
                // With a null record nothing is copied, so strings stay null and both dates stay
                // DateTime.MinValue.
                if (listWork != null)
                {
                    this.List_URL = listWork.List_URL;
                	this.Base_Template = listWork.Base_Template;
                	this.List_Name = listWork.List_Name;
                	this.Workflow_Template = listWork.Workflow_Template;
                	this.Workflow_Name = listWork.Workflow_Name;
                	this.Description = listWork.Description;
                	this.Created_Date = listWork.Created_Date;
                	this.Modified_Date = listWork.Modified_Date;
                	this.Task_List = listWork.Task_List;
                	this.History_List = listWork.History_List;
                	// The manual-start flag and both auto-start flags are held as text, so
                	// whatever the record holds is shown as is; no boolean parsing happens here.
                	this.Allow_Manual_Start = listWork.Allow_Manual_Start;
                	this.Auto_Start_Workflow_On_Item_Creation = listWork.Auto_Start_Workflow_On_Item_Creation;
                	this.Auto_Start_Workflow_On_Item_Change = listWork.Auto_Start_Workflow_On_Item_Change;
                	this.Permissions = listWork.Permissions; 
                }
            }
            catch (Exception ex) { }
        }

        /// <summary>
        /// The attribute text, not the property name, is the exposed label. Renaming the property
        /// leaves the label unchanged, while editing the attribute changes it.
        /// </summary>
        [DisplayName("List Url")]
        public string List_URL { get; set; }

        [DisplayName("Base Template")]
        public string Base_Template { get; set; }

        [DisplayName("List Name")]
        public string List_Name { get; set; }

        [DisplayName("Workflow Template")]
        public string Workflow_Template { get; set; }

        [DisplayName("Workflow Name")]
        public string Workflow_Name { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        /// <summary>
        /// The date properties are non-nullable, so an unset date cannot be null and reads
        /// DateTime.MinValue.
        /// </summary>
        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Modified Date")]
        public DateTime Modified_Date { get; set; }

        [DisplayName("Task List")]
        public string Task_List { get; set; }

        [DisplayName("History List")]
        public string History_List { get; set; }

        [DisplayName("Allow Manual Start")]
        public string Allow_Manual_Start { get; set; }

        [DisplayName("Auto-Start Workflow On Item Creation")]
        public string Auto_Start_Workflow_On_Item_Creation { get; set; }

        [DisplayName("Auto-Start Workflow On Item Change")]
        public string Auto_Start_Workflow_On_Item_Change { get; set; }

        [DisplayName("Permissions")]
        public string Permissions { get; set; }
    }
}
