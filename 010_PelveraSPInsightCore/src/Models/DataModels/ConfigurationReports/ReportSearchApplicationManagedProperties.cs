/*
 * Holds one managed property row for a report: the service, property name and type, aliases, a set
 * of behavior flags, token normalization and the crawled properties mapped to it, keyed by id and
 * grouped by jobId. Every field other than the two ints is a string.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.ConfigurationReports
{
    public class ReportSearchApplicationManagedProperties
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
        /// <summary>
        /// Aliases is one string even when there are several; splitting it is left to the reader.
        /// </summary>
        public string Aliases
        {
            get;
            set;
        }
        /// <summary>
        /// The behavior flags from here to UseInScopes are strings, not bools.
        /// </summary>
        public string AllowMultipleValues
        {
            get;
            set;
        }
        public string CompleteMatching
        {
            get;
            set;
        }
        public string CanDelete
        {
            get;
            set;
        }
        public string IsQueryable
        {
            get;
            set;
        }
        public string RemoveDuplicates
        {
            get;
            set;
        }
        public string IsRetrievable
        {
            get;
            set;
        }
        public string UseInScopes
        {
            get;
            set;
        }
        public string TokenNormalization
        {
            get;
            set;
        }
        public string MappedCrawledProperties
        {
            get;
            set;
        }
    }
}
