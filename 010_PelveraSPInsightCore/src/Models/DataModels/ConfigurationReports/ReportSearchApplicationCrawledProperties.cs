/*
 * Holds one crawled property row: service, category, name, type, an index flag and mapped
 * properties, all strings, keyed by id and grouped by jobId.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSearchApplicationCrawledProperties
    {
        [Key]
        public int id
        {
            get;
            set;
        }
        public int jobId
        {
            get;
            set;
        }
        public string ServiceName
        {
            get;
            set;
        }
        public string CategoryName
        {
            get;
            set;
        }
        public string PropertyName
        {
            get;
            set;
        }
        public string Type
        {
            get;
            set;
        }
        public string IncludedInIndex
        {
            get;
            set;
        }
        /// <summary>
        /// One string even when several properties are mapped; any separator is set by whoever
        /// fills it.
        /// </summary>
        public string MappedProperties
        {
            get;
            set;
        }
    }
}
