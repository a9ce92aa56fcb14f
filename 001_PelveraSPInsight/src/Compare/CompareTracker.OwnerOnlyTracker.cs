/*
 * Declares two tracker classes nested in CompareTracker, both implementing ITracker and
 * IDisposable; oIqDH keeps the CompareTracker handed to its constructor.
 */
using System;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Compare.ViewModels;
using System.Data.SqlClient;
using System.Data.Sql;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.ViewModels;
using System.Xml.Serialization;
using System.Security;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        internal partial class SiteUserResultTracker : ITracker, IDisposable
        {
        }

        internal partial class oIqDH : ITracker, IDisposable
        {
            /// <summary>
            /// Back-reference to the owning CompareTracker, supplied at construction.
            /// </summary>
            CompareTracker tracker;

            public oIqDH(CompareTracker
                trackerBase)
            {
                tracker = trackerBase;
            }
            /// <summary>
            /// Does nothing, so disposing this object leaves the referenced CompareTracker
            /// untouched.
            /// </summary>
            public void Dispose()
            {
            }
        }
    }
}
