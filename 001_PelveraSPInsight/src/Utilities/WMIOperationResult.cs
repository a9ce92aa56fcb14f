namespace Pelvera.SPInsight.Utilities
{
    /// <summary>
    /// Outcome of a machine operation (cloud check, removal of the on-premises source):
    /// whether it succeeded, its result value and the message of its failure.
    /// </summary>
    public class WMIOperationResult
    {
        public bool IsOperationSuccess { get; set; }

        public object Result { get; set; }

        public string ExceptionMessageBody { get; set; }
    }
}
