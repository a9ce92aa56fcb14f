namespace Pelvera.SPInsight.Core.Communication
{
    using System.Threading;
    using Pelvera.SPInsight.Core.Models;
    using Pelvera.SPInsight.Core.Models.DataModels;
    using Pelvera.SPInsight.Core.ProcessManagement;

    /// <summary>
    /// The names under which the handler pieces reach what the constructors keep: the task runner,
    /// the chart window, the live compare, the provisioning event, the connection settings and the
    /// lock shared by the database writes. Also registers the XML importer as the data collector.
    /// </summary>
    public partial class BroadcastServiceCallback
    {
        static BroadcastServiceCallback()
        {
            // The importer registers itself through the IDataCollector constructor.
            new DCy4H.XmlDataCollector();
        }

        internal static TaskRunnerCore MainContext
        {
            get { return _runnerCore; }
        }

        internal static ChartCore MainWindow
        {
            get { return lineChartCore; }
        }

        internal static LiveCompare SnapshotContext
        {
            get { return liveCompareModel; }
        }

        internal static AutoResetEvent ProvisionEvent
        {
            get { return _myResetEvent; }
        }

        internal static object LockObject
        {
            get { return _lock; }
        }

        internal DBConnectionString dbc
        {
            get { return dbConnString; }
        }
    }
}
