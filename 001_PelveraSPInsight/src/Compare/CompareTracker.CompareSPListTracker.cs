/*
 * Defines a list tracker nested inside CompareTracker that keeps the CompareTracker instance
 * passed to its constructor. Its Dispose method has an empty body, so disposing it releases
 * nothing and leaves that stored reference in place.
 */
using System;
using System.Collections.Generic;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Compare;
using Pelvera.SPInsight.Core.Compare.DataModels;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.Core.Models.DataModels;
using List = Pelvera.SPInsight.Core.Models.DataModels.List;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker: IDisposable
    {
        internal partial class CompareSPListTracker : ITracker, IDisposable
        {
            #region private private variable
            // Tracker base object reference
            private CompareTracker _trackerBase;
            #endregion

            #region Constructor
            /// <summary>
            /// The argument is stored without a null check, so a null trackerBase is accepted and
            /// kept as null.
            /// </summary>
            public CompareSPListTracker(CompareTracker trackerBase)
            {
                // This stores a reference, not a copy, so this tracker shares the state of the
                // same CompareTracker object.
                _trackerBase = trackerBase;
            }
            #endregion

            #region Public methods

            /// <summary>
            /// Dispose
            /// </summary>
            public void Dispose()
            {
            }
            #endregion
        }
    }
}
