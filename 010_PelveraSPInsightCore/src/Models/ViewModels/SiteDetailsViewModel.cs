/*
 * Builds a display object for a site from either a site collection record or a web record. Each
 * constructor fills only its own subset of properties: owner and database come from one source,
 * title and description from the other, and the unfilled ones stay null. Failures in either
 * constructor are logged, not thrown.
 */
using System.ComponentModel;
using Pelvera.Windows.Application.Logging;
using Pelvera.SPInsight.Core.Models.DataModels;

namespace Pelvera.SPInsight.Core.Models.ViewModels
{
    public class SiteDetailsViewModel
    {

        #region  Constructor

        /// <summary>
        /// Leaves every property null, so properties must be set afterwards.
        /// </summary>
        public SiteDetailsViewModel() { }
        
        public SiteDetailsViewModel(SiteCollection siteColl)
        {
            try
            {
                URL = siteColl.url;
                Owner = siteColl.Owner;
                ContentDataBase = siteColl.ContentDataBase;
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionViewModel", "SiteCollectionViewModel", ex);
            }
        }

        public SiteDetailsViewModel(Web web)
        {
            try
            {
                Title = web.Title;
                Description = web.Description;
            }
            catch (System.Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionViewModel", "SiteCollectionViewModel", ex);
            }
        }
    
        #endregion

        #region Public Property

        /// <summary>
        /// URL carries no DisplayName, so consumers that label by that attribute fall back to the
        /// property name.
        /// </summary>
        public string URL { get; set; }

        [DisplayName("Title")]
        public string Title { get; set; }

        [DisplayName("Description")]
        public string Description { get; set; }

        [DisplayName("Primary Administrator")]
        public string Owner { get; set; }

        [DisplayName("Database Name")]
        public string ContentDataBase { get; set; }
    
        #endregion

    }
}
