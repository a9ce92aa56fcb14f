namespace Pelvera.SPInsight.Core
{
    using System.Collections.Generic;

    /// <summary>
    /// Interface for providing properties for a task
    /// </summary>
    public interface ITaskProperties
    {
        /// <summary>
        /// Gets or sets the name of the Task
        /// </summary>
        string TaskName { get; set; }

        /// <summary>
        /// Gets or sets the type of the Task
        /// </summary>
        string TaskType { get; set; }

        /// <summary>
        /// Gets or sets takes Path for the current Task Settings File
        /// </summary>
        string TaskSettingsPath { get; set; }

        /// <summary>
        /// Gets the List containing PropertyInfo
        /// </summary>
        List<PropertyInfo> TaskPropertyList { get; }

        /// <summary>
        /// Contains method to Filling out the Properties
        /// </summary>
        void LoadProperties();
    }
}
