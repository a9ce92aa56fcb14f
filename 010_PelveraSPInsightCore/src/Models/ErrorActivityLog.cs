/*
 * Data-annotated entity describing one logged error: when it started, which job and scope it
 * belongs to, its type and its message.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Data.SqlClient;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    public class ErrorActivityLog
    {
        #region "Properties"

        /// <summary>
        /// Marked with [Key] as the entity's primary key; the Guid Id is a separate field.
        /// </summary>
        [Key]
        public Int32 uniqueId { get; set; }

        public string StartTime { get;set;}
        public Guid Id { get; set; }
        public Int32  JobId { get; set; }
        public string ScopeName { get; set; }
        public string Type { get; set; }
        public string ErrorMessage { get; set; }
        #endregion
    }
}
