/*
 * Three display types for stale content at document, list and site level, each built from its own
 * data model. Every constructor copies fields only when its input is non-null and discards any
 * exception without logging. A failure therefore leaves a partly or wholly default object with no
 * trace. The properties use lowercase names, and DisplayName attributes supply the labels that are
 * shown.
 */
using System.ComponentModel;
using System;

using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{

    public class StaleDocumentsViewModel
    {
        /// <summary>
        /// With a null input, string properties stay null, size stays 0 and itemModifiedDate stays
        /// DateTime.MinValue. A consumer must check those defaults to tell a missing record from a
        /// zero-size item.
        /// </summary>
        public StaleDocumentsViewModel(StaleDocuments documents)
        {
            // The empty catch drops exceptions without writing to the error log, unlike the
            // logging view models, so failures here leave no record.
            try
            {
                if (documents != null)
                {
                    this.webUrl = documents.webUrl;
                    this.webTitle = documents.webTitle;
                    this.listUrl = documents.listUrl;
                    this.listTitle = documents.listTitle;
                    this.itemUrl = documents.itemUrl;
                    this.itemName = documents.itemName;
                    this.itemContentType = documents.itemContentType;
                    this.size = documents.size;
                    this.author = documents.author;
                    this.editor = documents.editor;
                    this.itemModifiedDate = documents.itemModifiedDate;
                }
            }
            catch (Exception) { }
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

        [DisplayName("Item ContentType")]
        public string itemContentType { get; set; }

        /// <summary>
        /// size is a double copied unchanged, with no unit conversion here.
        /// </summary>
        [DisplayName("Size")]
        public double size { get; set; }

        [DisplayName("Author")]
        public string author { get; set; }

        [DisplayName("Editor")]
        public string editor { get; set; }

        [DisplayName("Item Modified Date")]
        public DateTime itemModifiedDate { get; set; }

    }

    public class StaleListsViewModel
    {
        /// <summary>
        /// Maps ListName onto listTitle, the one member whose name differs between data model and
        /// view model other than by case. A null input leaves size at 0 and lastModifiedDate at
        /// DateTime.MinValue.
        /// </summary>
        public StaleListsViewModel(StaleLists lists)
        {
            try
            {
                if (lists != null)
                {
                    this.webUrl = lists.WebUrl;
                    this.webTitle = lists.WebTitle;
                    this.listUrl = lists.ListUrl;
                    this.listTitle = lists.ListName;
                    this.size = lists.Size;
                    this.createdBy = lists.CreatedBy;
                    this.lastModifiedDate = lists.LastModifiedDate;
                }
            }
            catch (Exception) { }
        }

        [DisplayName("Web Url")]
        public string webUrl { get; set; }

        [DisplayName("Web Title")]
        public string webTitle { get; set; }

        [DisplayName("List Url")]
        public string listUrl { get; set; }

        [DisplayName("List Title")]
        public string listTitle { get; set; }

        [DisplayName("Size")]
        public double size { get; set; }

        [DisplayName("CreatedBy")]
        public string createdBy { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime lastModifiedDate { get; set; }
    }

    public class StaleSitesViewModel
    {
        /// <summary>
        /// Also copies createdDate, which the list and document views lack. With a null input, both
        /// dates stay DateTime.MinValue and size stays 0.
        /// </summary>
        public StaleSitesViewModel(StaleSites sites)
        {
            try
            {
                if (sites != null)
                {
                    this.webUrl = sites.WebUrl;
                    this.webTitle = sites.WebTitle;
                    this.size = sites.Size;
                    this.createdDate = sites.CreatedDate;
                    this.createdBy = sites.CreatedBy;
                    this.lastModifiedDate = sites.LastModifiedDate;
                }
            }
            catch (Exception) { }
        }

        [DisplayName("Web Url")]
        public string webUrl { get; set; }

        [DisplayName("Web Title")]
        public string webTitle { get; set; }

        [DisplayName("Size")]
        public double size { get; set; }

        [DisplayName("Created Date")]
        public DateTime createdDate { get; set; }

        [DisplayName("CreatedBy")]
        public string createdBy { get; set; }

        [DisplayName("Last Modified Date")]
        public DateTime lastModifiedDate { get; set; }
    }


}
