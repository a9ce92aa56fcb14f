/*
 * Declares a site-page tracker nested in the compare tracker, implementing ITracker and
 * IDisposable; each instance keeps the outer tracker it was built with.
 */
namespace Pelvera.SPInsight.Compare {
  using System;
  using System.Runtime.Versioning;
  using System.Threading.Tasks;
  using System.Windows.Forms;
  using Pelvera.SPInsight.Core;
  using Pelvera.SPInsight.Core.Models;
  using Pelvera.SPInsight.Core.Models.DataModels;
  using Pelvera.SPInsight.UserControls.Advanced;
  public partial class CompareTracker : IDisposable {
    internal partial class SitePageTracker : ITracker, IDisposable {
      /// <summary>
      /// Set once by the constructor and not reassignable afterwards, since the field is readonly.
      /// </summary>
      readonly CompareTracker trackerBase;

      public SitePageTracker(CompareTracker trackerBase) {
        this.trackerBase = trackerBase;
      }

      #region ITracker Members

      public void Dispose() {
      }

      #endregion

      public async System.Threading.Tasks.Task Load() {
      }
    }
  }
}
