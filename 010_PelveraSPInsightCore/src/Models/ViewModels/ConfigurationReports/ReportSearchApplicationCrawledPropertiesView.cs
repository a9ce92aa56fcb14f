/*
 * Turns one crawled-property record of a search service into a six-column string report row, with
 * captions from DisplayName attributes. A null record leaves every column null. Any exception
 * while copying is caught and dropped, so the columns already set keep their values.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSearchApplicationCrawledPropertiesView
    {
        public ReportSearchApplicationCrawledPropertiesView(DataModels.ConfigurationReports.ReportSearchApplicationCrawledProperties result)
        {
            try
            {
                if (result != null)
                {
                    this.ServiceName = result.ServiceName;
                    this.CategoryName = result.CategoryName;
                    this.PropertyName = result.PropertyName;
                    this.Type = result.Type;
                    this.IncludedInIndex = result.IncludedInIndex;
                    // MappedProperties is held as a single string exactly as the source supplies
                    // it. Any list of mapped names inside it is not split here.
                    this.MappedProperties = result.MappedProperties;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Service Name")]
        public string ServiceName { get; set; }

        [DisplayName("Category Name")]
        public string CategoryName { get; set; }

        [DisplayName("Property Name")]
        public string PropertyName { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Included In Index")]
        public string IncludedInIndex { get; set; }

        [DisplayName("Mapped Properties")]
        public string MappedProperties { get; set; }
    }
}
