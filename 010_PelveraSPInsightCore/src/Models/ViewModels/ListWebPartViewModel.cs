/*
 * Copies six descriptive fields of a list web part data model into string properties labelled with
 * DisplayName attributes for display.
 */
using System;
using System.Collections.Generic;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    using Pelvera.Windows.Application.Logging;
    public class ListWebPartViewModel
    {
        /// <summary>
        /// Static, so one list is shared by every instance and caller in the process.
        /// </summary>
        public static System.Collections.Generic.List<string> listWebPartSelectedProperties;
        /// <summary>
        /// There is no null check here: a null webpart throws at the first read, the catch logs it,
        /// and every property stays null.
        /// </summary>
        public ListWebPartViewModel(Core.Models.DataModels.ListWebPart webpart)
        {
            try
            {
                Author = webpart.Author;
                CharSetName = webpart.CharSetName;
                WebPartType = webpart.WebPartType;
                // Timestamps are copied as strings, so their format is whatever the data model
                // supplies.
                TimeCreated = webpart.TimeCreated;
                TimeLastModified = webpart.TimeLastModified;
                WebPartName = webpart.WebPartName;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentDBViewModel", "ContentDBViewModel", ex);
            }
        }
        [System.ComponentModel.DisplayName("WebPart name")]
        public string WebPartName { get; set; }

        [System.ComponentModel.DisplayName("CharSet name")]
        public string CharSetName { get; set; }

        [System.ComponentModel.DisplayName("Time created")]
        public string TimeCreated { get; set; }

        [System.ComponentModel.DisplayName("Time last modified")]
        public string TimeLastModified { get; set; }

        [System.ComponentModel.DisplayName("WebPart type")]
        public string WebPartType { get; set; }

        public string Author { get; set; }
    }
}
