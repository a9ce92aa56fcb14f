/*
 * Gives the nested site collection compare tracker a Load method with an empty body, so awaiting
 * it completes at once and reads or changes no tracker or context state.
 */
using System;
using System.Web;
using Microsoft.SharePoint.Client;
using System.Threading.Tasks;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.Contracts;
using Pelvera.SPInsight.Core.Compare.DataModels;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteCollectionCompareTracker : ITracker
        {
            public async System.Threading.Tasks.Task Load()
            {
            }
        }
    }
}
