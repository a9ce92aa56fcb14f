/*
 * Gives the nested site feature tracker a TrackChanges method with an empty body, so awaiting it
 * returns a completed task and touches no tracker or context state.
 */
using System;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.Client;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Threading.Tasks;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteFeatureTracker : ITracker
        {
            public async System.Threading.Tasks.Task TrackChanges()
            {
            }
        }
    }
}
