/*
 * Copies one ReportConfigWebParts record into a ten-property display row with labelled columns.
 * Null input leaves strings null, both dates at DateTime.MinValue and Size at 0. An exception
 * raised partway through is discarded, and later properties stay at those defaults.
 */
using System;
using System.ComponentModel;
using Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportWebPartsView
    {
        public ReportWebPartsView(ReportConfigWebParts webPart)
        {
            try
            {
                if (webPart != null)
                {
                    this.Web_URL = webPart.Web_URL;
                    this.Web_Title = webPart.Web_Title;
                    this.Web_Part_Title = webPart.Web_Part_Title;
                    this.Web_Part_Name = webPart.Web_Part_Name;
                    this.Parent_Folder = webPart.Parent_Folder;
                    this.Author = webPart.Author;
                    // Created_Date and Last_Modified_Date are non-nullable DateTime values copied
                    // without conversion.
                    this.Created_Date = webPart.Created_Date;
                    this.Last_Modified_By = webPart.Last_Modified_By;
                    this.Last_Modified_Date = webPart.Last_Modified_Date;
                    // Size is a float and its label gives the unit, so 1.5 displays as 1.5 under
                    // "Size (in KB)".
                    this.Size = webPart.Size;
                }
            }
            catch (Exception ex) { }
        }

        [DisplayName("Web URL")]
        public string Web_URL { get; set; }

        [DisplayName("Web Title")]
        public string Web_Title { get; set; }

        [DisplayName("Web Part Title")]
        public string Web_Part_Title { get; set; }

        [DisplayName("Web Part Name")]
        public string Web_Part_Name { get; set; }

        [DisplayName("Parent Folder")]
        public string Parent_Folder { get; set; }

        [DisplayName("Author")]
        public string Author { get; set; }

        [DisplayName("Created Date")]
        public DateTime Created_Date { get; set; }

        [DisplayName("Last Modified By")]
        public string Last_Modified_By { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime Last_Modified_Date { get; set; }

        [DisplayName("Size (in KB)")]
        public float Size { get; set; }
    }
}
