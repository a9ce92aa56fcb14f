using System.Windows;
using System.Windows.Controls;
using Pelvera.DockitSPMgr.Core;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for SnapShotTaskRunner.xaml
    /// </summary>
    public partial class SnapShotTaskRunner : UserControl
    {
        /// <summary>
        /// Code-behind only builds the layout; nothing here fills progress, task lines or results.
        /// </summary>
        public SnapShotTaskRunner()
        {
            InitializeComponent();
        }

        // MainWindow's names for the running task's name, description, status and progress.
        internal TextBlock txtTaskName { get { return NameText; } }
        internal TextBlock txtTaskDescription { get { return DescriptionText; } }
        internal TextBlock lblLogo { get { return StatusText; } }
        internal ProgressBar appCommonProgress { get { return ProgressBar; } }
    }
}
