using System;

namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// This class represents a Compare tracker.
    /// </summary>
    public partial class CompareTracker : IDisposable
    {
        #region Inner Classes
        /// <summary>
        /// This class represents a Compare tracker.
        /// </summary>
        internal partial class WebPartTracker : ITracker, IDisposable
        {
            #region Private Properties
            /// <summary>
            /// Stores Compare tracker reference.
            /// </summary>
            private CompareTracker compareTracker;
            #endregion

            #region Public Constructor
            /// <summary>
            /// This method initializes class instance. 
            /// </summary>
            /// <param name="trackerBase">Specifies Compare tracker reference.</param>
            public WebPartTracker(CompareTracker trackerBase)
            {
                // The parent is kept exactly as passed, with no null check, so a null argument is
                // stored and fails only when later code uses it. This tracker does not own the
                // parent: its Dispose releases nothing, and the CompareTracker is left to be
                // disposed on its own.
                this.compareTracker = trackerBase;
            }
            #endregion

            #region Public Methods
            /// <summary>
            /// This method disposes this class instance explicitly.
            /// </summary>
            public void Dispose()
            {

            }
            #endregion
        }
        #endregion
    }
}
