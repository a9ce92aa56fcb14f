/*
 * Holds one content database: name, id, server, farm attachment flags, site counts and backup size
 * as strings, with an int uniqueId key and a link to the WebApplication it belongs to.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels
{
    public class ContentDatabase
    {
        [Key]
        public int uniqueId
        {
            get;
            set;
        }
        public string Name
        {
            get;
            set;
        }
        /// <summary>
        /// A string id, separate from the int uniqueId key.
        /// </summary>
        public string Id
        {
            get;
            set;
        }
        public string Server
        {
            get;
            set;
        }
        public string IsExistsInFarm
        {
            get;
            set;
        }
        public string IsAttachedToFarm
        {
            get;
            set;
        }
        public string SiteCount
        {
            get;
            set;
        }
        public string MaximumNumberofSites
        {
            get;
            set;
        }
        public string DiskSizeRequiredForBackup
        {
            get;
            set;
        }
        /// <summary>
        /// Declared virtual, so a derived type can override how the related WebApplication is read
        /// or set.
        /// </summary>
        public virtual WebApplication WebApplication
        {
            get;
            set;
        }
    }
}
