using System.ComponentModel;
using System;
using System.Collections.Generic;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Grid row for one list form, as the compare details grid and the list form tracker show it.
    /// </summary>
    public class ListFormViewModel
    {
        #region public methods
        public ListFormViewModel(ListForm listForm)
        {
            try
            {
                this.Url = listForm.Url;
                this.ServerRelativeUrl = listForm.ServerRelativeUrl;
                this.MobileUrl = listForm.MobileUrl;
                this.TemplateName = listForm.TemplateName;
                this.Type = listForm.Type;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListFormViewModel", "ListFormViewModel", ex);
            }
        }
        #endregion

        #region properties

        [DisplayName("Url")]
        public string Url { get; set; }

        [DisplayName("Server Relative Url")]
        public string ServerRelativeUrl { get; set; }

        [DisplayName("Mobile Url")]
        public string MobileUrl { get; set; }

        [DisplayName("Template Name")]
        public string TemplateName { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        #endregion
    }

    public static class ListFormViewModelExtension
    {
        /// <summary>
        /// Returns the labels of the fields that differ; an empty list means the forms match.
        /// </summary>
        public static List<String> GetDifference(this ListFormViewModel formSource, ListFormViewModel formDestination)
        {
            List<string> diffrence = new List<string>();
            if (formSource.Url != formDestination.Url)
                diffrence.Add("Url");
            if (formSource.ServerRelativeUrl != formDestination.ServerRelativeUrl)
                diffrence.Add("Server Relative Url");
            if (formSource.MobileUrl != formDestination.MobileUrl)
                diffrence.Add("Mobile Url");
            if (formSource.TemplateName != formDestination.TemplateName)
                diffrence.Add("Template Name");
            if (formSource.Type != formDestination.Type)
                diffrence.Add("Type");
            return diffrence;
        }
    }
}
