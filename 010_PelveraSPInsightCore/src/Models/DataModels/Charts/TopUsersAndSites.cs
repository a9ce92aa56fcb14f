/*
 * Holds one user entry: account name, display name, e-mail, role text and an integer hit count,
 * keyed by id and grouped by jobID.
 */
using System.ComponentModel.DataAnnotations;

namespace Pelvera.SPInsight.Core.Models.DataModels.Charts
{
    public class TopUsersAndSites
    {
        [Key]
        public int id
        {
            get;
            set;
        }
        public string UserName
        {
            get;
            set;
        }
        /// <summary>
        /// An int, so ordering users by Hits sorts numerically, unlike the string counts in the
        /// captured models.
        /// </summary>
        public int Hits
        {
            get;
            set;
        }
        public string DisplayName
        {
            get;
            set;
        }
        public string EMailId
        {
            get;
            set;
        }
        public string UsersRole
        {
            get;
            set;
        }
        public int jobID
        {
            get;
            set;
        }
    }
}
