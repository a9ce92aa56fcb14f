namespace Pelvera.SPInsight.Compare
{
    /// <summary>
    /// What a tracker's Load works on: the compare tracker that holds the connection, the job
    /// nodes and the fetched data of both sides.
    /// </summary>
    public class TrackerProcessingContext
    {
        public TrackerProcessingContext(CompareTracker connection)
        {
            Connection = connection;
        }

        public CompareTracker Connection { get; private set; }
    }
}
