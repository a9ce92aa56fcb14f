namespace Pelvera.SPInsight.Core
{
    using System.Windows.Forms;

    /// <summary>
    /// Defines Members for Accessing WizardForum
    /// </summary>
    public interface IWizardManager
    {
        /// <summary>
        /// Gets or sets the name of the Task
        /// </summary>
        string TaskName { get; set; }

        /// <summary>
        /// Gets or sets the Application Path
        /// </summary>
        string ApplicationPath { get; set; }

        /// <summary>
        /// Gets or sets the type of the Task.
        /// Exists for Checking the Tasks Consistency in Wizards
        /// </summary>
        string TaskType { get; set; }

        /// <summary>
        /// Handles the Task Result from the Wizard
        /// </summary>
        /// <returns>DialogResult</returns>
        DialogResult ShowWizard();
    }
}
