namespace Pelvera.SPInsight.Core
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Threading.Tasks;
    using System.Xml.XPath;
    using Communication;
    using DocumentFormat.OpenXml.Packaging;
    using Models;
    using Models.DataModels;
    using Pelvera.SPInsight.Core.Common;
    using Pelvera.SPInsight.Core.Exporting;
    using Pelvera.Windows.Application.Logging;

    /// <summary>
    /// Task run status
    /// </summary>
    public enum RunTaskResult
    {
        /// <summary>
        /// Task completed
        /// </summary>
        Completed,

        /// <summary>
        /// Task incomplete
        /// </summary>
        Incomplete,

        /// <summary>
        /// Task evaluation limit exceeded
        /// </summary>
        ByEvalLimit,

        /// <summary>
        /// Task cancelled by the user
        /// </summary>
        ByCancellation,

        /// <summary>
        /// Task Started
        /// </summary>
        Started,
        
        /// <summary>
        /// Task is In Progress
        /// </summary>
        InProgress
    }
}
