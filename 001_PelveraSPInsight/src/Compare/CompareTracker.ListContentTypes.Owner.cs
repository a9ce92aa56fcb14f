/*
 * Nests two trackers in the compare tracker. The list content type tracker keeps the owning
 * compare tracker it is given at construction, and disposing it releases nothing. The content
 * tracker adds only its interfaces here.
 */
using Microsoft.SharePoint.Client;

using System;
using System.Runtime.CompilerServices;
using Pelvera.DockitSPMgr.Core;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.Windows.Application;
using Pelvera.Windows.Management;
namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class ContentTracker : ITracker, IDisposable
        {
        }

        internal partial class ListContentTypeTracker : ITracker, IDisposable
        {
            /// <summary>
            /// Stored without a check, so a null argument stays null.
            /// </summary>
            private CompareTracker compareTracker;

            public ListContentTypeTracker(CompareTracker trackerBase)
            {
                compareTracker = trackerBase;
            }

            #region IDisposable
            /// <summary>
            /// Does nothing, so disposing this tracker leaves the owning compare tracker untouched.
            /// </summary>
            public void Dispose()
            {
            }

            #endregion
        }
    }
}
