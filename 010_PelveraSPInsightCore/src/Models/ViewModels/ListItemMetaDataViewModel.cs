using System.ComponentModel;
using System;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    /// <summary>
    /// Grid row for the metadata of one list item; the compare details grid transposes these rows
    /// by "Item Name" and adds the item's own column values beside them.
    /// </summary>
    public class ListItemMetaDataViewModel
    {
        #region public methods
        public ListItemMetaDataViewModel(ListContentMetaData listItemMetaData)
        {
            try
            {
                this.ItemName = listItemMetaData.ItemName;
                this.ItemUrl = listItemMetaData.ItemUrl;
                this.ContentType = listItemMetaData.ContentType;
                this.Created = listItemMetaData.Created;
                this.CreatedBy = listItemMetaData.CreatedBy;
                this.Modified = listItemMetaData.Modified;
                this.ModifiedBy = listItemMetaData.ModifiedBy;
                this.CheckSum = listItemMetaData.CheckSum;
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemMetaDataViewModel", "ListItemMetaDataViewModel", ex);
            }
        }
        #endregion

        #region properties

        [DisplayName("Item Name")]
        public string ItemName { get; set; }

        [DisplayName("Item Url")]
        public string ItemUrl { get; set; }

        [DisplayName("Content Type")]
        public string ContentType { get; set; }

        [DisplayName("Created")]
        public string Created { get; set; }

        [DisplayName("Created By")]
        public string CreatedBy { get; set; }

        [DisplayName("Modified")]
        public string Modified { get; set; }

        [DisplayName("Modified By")]
        public string ModifiedBy { get; set; }

        [DisplayName("Check Sum")]
        public string CheckSum { get; set; }

        #endregion
    }
}
