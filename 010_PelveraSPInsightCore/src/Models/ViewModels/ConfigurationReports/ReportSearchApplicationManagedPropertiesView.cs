/*
 * Defines two report rows built from the same managed-property record of a search service.
 * ReportSearchApplicationManagedPropertiesView copies thirteen string columns.
 * ReportSearchApplicationManagedPropertiesView2007 copies twelve, leaving out CompleteMatching.
 * Both constructors do nothing when the record is null, leaving every column null. Both catch and
 * drop any exception raised while copying, so a failure partway keeps the columns set before it
 * and leaves the rest null. Each column's caption comes from its DisplayName attribute.
 */
using System;
using System.Linq;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels.ConfigurationReports
{
    public class ReportSearchApplicationManagedPropertiesView
    {
        public ReportSearchApplicationManagedPropertiesView(DataModels.ConfigurationReports.ReportSearchApplicationManagedProperties result)
        {
            try
            {
                if (result != null)
                {
                    this.ServiceName = result.ServiceName;
                    this.PropertyName = result.PropertyName;
                    this.PropertyName = result.PropertyName;
                    this.Type = result.Type;
                    this.Aliases = result.Aliases;
                    this.AllowMultipleValues = result.AllowMultipleValues;
                    // CompleteMatching is read only by this class. The 2007 variant has no such
                    // column and never reads it.
                    this.CompleteMatching = result.CompleteMatching;
                    this.CanDelete = result.CanDelete;
                    this.IsQueryable = result.IsQueryable;
                    this.RemoveDuplicates = result.RemoveDuplicates;
                    this.IsRetrievable = result.IsRetrievable;
                    this.UseInScopes = result.UseInScopes;
                    this.TokenNormalization = result.TokenNormalization;
                    // MappedCrawledProperties is copied last, so a failure reading any earlier
                    // source member leaves it null.
                    this.MappedCrawledProperties = result.MappedCrawledProperties;                    
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Service Name")]
        public string ServiceName { get; set; }

        [DisplayName("Property Name")]
        public string PropertyName { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Aliases")]
        public string Aliases { get; set; }

        [DisplayName("Allow Multiple Values")]
        public string AllowMultipleValues { get; set; }

        [DisplayName("Complete Matching")]
        public string CompleteMatching { get; set; }

        [DisplayName("Can Delete")]
        public string CanDelete { get; set; }

        [DisplayName("Is Queryable")]
        public string IsQueryable { get; set; }

        [DisplayName("Remove Duplicates")]
        public string RemoveDuplicates { get; set; }

        [DisplayName("Is Retrievable")]
        public string IsRetrievable { get; set; }

        [DisplayName("Use In Scopes")]
        public string UseInScopes { get; set; }

        [DisplayName("Token Normalization")]
        public string TokenNormalization { get; set; }

        [DisplayName("Mapped Crawled Properties")]
        public string MappedCrawledProperties { get; set; }
    }

    /// <summary>
    /// Accepts the same ReportSearchApplicationManagedProperties type as the full view, so the same
    /// data record can feed either shape. Its column set is the full view's minus CompleteMatching.
    /// All other captions and the copy order match the full view.
    /// </summary>
    public class ReportSearchApplicationManagedPropertiesView2007
    {
        public ReportSearchApplicationManagedPropertiesView2007(DataModels.ConfigurationReports.ReportSearchApplicationManagedProperties result)
        {
            try
            {
                // A null record leaves all twelve columns null. An exception is caught below,
                // keeping only the values assigned before it.
                if (result != null)
                {
                    this.ServiceName = result.ServiceName;
                    this.PropertyName = result.PropertyName;
                    this.PropertyName = result.PropertyName;
                    this.Type = result.Type;
                    this.Aliases = result.Aliases;
                    this.AllowMultipleValues = result.AllowMultipleValues;
                    this.CanDelete = result.CanDelete;
                    this.IsQueryable = result.IsQueryable;
                    this.RemoveDuplicates = result.RemoveDuplicates;
                    this.IsRetrievable = result.IsRetrievable;
                    this.UseInScopes = result.UseInScopes;
                    this.TokenNormalization = result.TokenNormalization;
                    // Last assignment. It stays null whenever copying stops early.
                    this.MappedCrawledProperties = result.MappedCrawledProperties;
                }
            }
            catch (Exception)
            {
            }
        }

        [DisplayName("Service Name")]
        public string ServiceName { get; set; }

        [DisplayName("Property Name")]
        public string PropertyName { get; set; }

        [DisplayName("Type")]
        public string Type { get; set; }

        [DisplayName("Aliases")]
        public string Aliases { get; set; }

        [DisplayName("Allow Multiple Values")]
        public string AllowMultipleValues { get; set; }

        [DisplayName("Can Delete")]
        public string CanDelete { get; set; }

        [DisplayName("Is Queryable")]
        public string IsQueryable { get; set; }

        [DisplayName("Remove Duplicates")]
        public string RemoveDuplicates { get; set; }

        [DisplayName("Is Retrievable")]
        public string IsRetrievable { get; set; }

        [DisplayName("Use In Scopes")]
        public string UseInScopes { get; set; }

        [DisplayName("Token Normalization")]
        public string TokenNormalization { get; set; }

        [DisplayName("Mapped Crawled Properties")]
        public string MappedCrawledProperties { get; set; }
    }
}
