using Pelvera.SPInsight.Core.Common;

namespace Pelvera.SPInsight.Core.Models
{
    public partial class ExportForSchedule
    {
          /// <summary>
          /// Starts empty rather than null, so it can be read before any error is recorded.
          /// </summary>
          private string _errorMessage = "";
          private string _taskName = "";
          /// <summary>
          /// Starts as Eval, so every instance counts as an evaluation copy until code in this
          /// assembly sets another value.
          /// </summary>
          internal EvalTypeEnum vEvalTypeEnum = EvalTypeEnum.Eval;

          /// <summary>
          /// Creates a scheduled export job for a saved report.
          /// </summary>
          /// <param name="reportName">Name of saved report</param>
          /// <param name="jobid">System recordID of Job</param>
          /// <param name="filePath">Export file path</param>
          /// <param name="taskName">task name</param>
        public ExportForSchedule(string reportName, int jobid, string filePath, string taskName)
          {
              // Arguments are stored as given, without checks; null or empty values pass through
              // unchanged.
              this.reportName = reportName;
              this.jobId = jobid;
              this.exportFilePath = filePath;
              this._taskName = taskName;
          }
    }
}
