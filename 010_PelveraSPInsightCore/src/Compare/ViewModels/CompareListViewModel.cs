/*
 * View row for one list in a comparison, holding its URL, ids, title, job, Flag and Difference
 * text, parent web and image URLs, and whether it is the source side.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Compare.ViewModels
{
    public class CompareListViewModel
    {
        /// <summary>
        /// DisplayName sets the label "Url" for this property.
        /// </summary>
        [DisplayName("Url")]
        public String Url { get; set; }

        public int UniqueId { get; set; }

        public String Id { get; set; }

        public String Title { get; set; }

        public int JobId { get; set; }

        public String Flag { get; set; }

        public String Difference { get; set; }

        public String ParentWebUrl { get; set; }

        public String ImageUrl { get; set; }

        public bool IsSource { get; set; }
    }
}
