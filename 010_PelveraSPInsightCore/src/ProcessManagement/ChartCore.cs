/*
 * Holds one chart update event source and a BroadcastServiceCallback that receives this ChartCore
 * at construction. LineChartCore returns the same event source instance for the object's whole
 * life.
 */
using System.Windows.Forms;

using Pelvera.SharePoint.Remoting.RequestManagement;

using Pelvera.Windows.Application.Logging;

using Pelvera.SPInsight.Core.Communication;
using Pelvera.SPInsight.Core.Models.DataModels;



namespace Pelvera.SPInsight.Core.ProcessManagement
{
    public class ChartCore
    {
        /// <summary>
        /// Public and assignable, so code holding the ChartCore can replace the callback after
        /// construction.
        /// </summary>
        public BroadcastServiceCallback service;

        #region Construction
        
        public ChartCore()
        {
            // Field initializers run before the constructor body, so LineChartCore_ already exists
            // when the callback receives this instance.
            service = new BroadcastServiceCallback(this);
        }

        #endregion
        
        #region Fields

        private ChartCoreUpdateEventSource LineChartCore_ = new ChartCoreUpdateEventSource();

        #endregion

        #region Properties

        #region UpdateEventSources

        /// <summary>
        /// Gets the ChartCoreUpdateEventSource of Chart Core.
        /// </summary>
        public ChartCoreUpdateEventSource LineChartCore
        {
            get { return LineChartCore_; }
        }
        #endregion
        #endregion
    }
}
