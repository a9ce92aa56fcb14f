/*
 * Gives the nested site collection compare tracker a TrackChanges method with an empty body, so a
 * call returns a completed task at once and records no changes or tracker state, whatever the
 * context holds.
 */
using System;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.Client;
using Pelvera.Resources;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.Contracts;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core.Filters;
using Microsoft.SharePoint.Client.WebParts;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteCollectionCompareTracker : ITracker
        {
            public async System.Threading.Tasks.Task TrackChanges()
            {
            }
        }
    }
}
