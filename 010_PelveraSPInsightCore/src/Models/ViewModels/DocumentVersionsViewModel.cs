/*
 * Copies one document version record, with its web, list, item and version details, into
 * properties whose DisplayName attributes give readable labels to components that read
 * System.ComponentModel metadata. The class has no access modifier, so it is internal to its
 * assembly.
 */
using System;
using System.ComponentModel;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    class DocumentVersionsViewModel
    {
        public DocumentVersionsViewModel(Pelvera.SPInsight.Core.Models.DataModels.DocumentVersions documents)
        {
            // Exceptions here are swallowed without logging, unlike the other view models. A
            // failure leaves the remaining fields at their defaults with no trace.
            try
            {
                // With null input, the strings stay null, the count, ID and size stay 0, and both
                // dates stay DateTime.MinValue.
                if (documents != null)
                {
                    this.webUrl = documents.webUrl;
                    this.webTitle = documents.webTitle;
                    this.listUrl = documents.listUrl;
                    this.listTitle = documents.listTitle;
                    this.itemUrl = documents.itemUrl;
                    this.itemName = documents.itemName;
                    this.listItemVersionCount = documents.listItemVersionCount;
                    // The source member size feeds versionSize and VersionID feeds versionID, so
                    // names differ between the data model and the view model.
                    this.versionSize = documents.size;
                    this.versionID = documents.VersionID;
                    this.versionAuthor = documents.VersionAuthor;
                    this.CreatedOn = documents.CreatedOn;
                    this.VersionLastModified = documents.VersionLastModified;
                }
            }
            catch (Exception)
            {
               //This exception handle intentionally left empty. 
            }
        }
        [DisplayName("Web Url")]
        public string webUrl { get; set; }
        [DisplayName("Web Title")]
        public string webTitle { get; set; }
        [DisplayName("List Url")]
        public string listUrl { get; set; }
        [DisplayName("List Title")]
        public string listTitle { get; set; }
        [DisplayName("Item Url")]
        public string itemUrl { get; set; }
        [DisplayName("Item Name")]
        public string itemName { get; set; }
        [DisplayName("List Item Version Count")]
        public int listItemVersionCount { get; set; }
        [DisplayName("Version Size")]
        public double versionSize { get; set; }
        [DisplayName("Version ID")]
        public int versionID { get; set; }
        [DisplayName("Version Author")]
        public string versionAuthor { get; set; }
        [DisplayName("Created On")]
        public DateTime CreatedOn { get; set; }
        [DisplayName("Version Last Modified")]
        public DateTime VersionLastModified { get; set; }
    }
}
