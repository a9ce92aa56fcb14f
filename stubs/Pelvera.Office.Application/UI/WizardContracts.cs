// Stands in for the maker's Pelvera.Office.Application.UI wizard contracts (what a wizard view tells its navigator).
using System;

namespace Pelvera.Office.Application.UI
{
    /// <summary>Which moves a wizard view allows while it is shown.</summary>
    public partial interface IWizardViewTransition
    {
        bool SupportsBack { get; }

        bool SupportsNext { get; }

        bool SupportsFinish { get; }

        bool SupportsCancel { get; }

        /// <summary>True when the view must validate before the wizard goes back.</summary>
        bool ValidateOnBack { get; }
    }

    /// <summary>A view that reports the progress of a process it runs.</summary>
    public partial interface IProcessStatusUpdatable
    {
        event EventHandler<ProcessStatusUpdateEventArgs> ProcessStatusUpdate;
    }

    public partial class ProcessStatusUpdateEventArgs : EventArgs
    {
        public ProcessStatusUpdateEventArgs(string statusText)
            : this(statusText, 0)
        {
        }

        public ProcessStatusUpdateEventArgs(string statusText, int percentageCompleted)
        {
            StatusText = statusText;
            PercentageCompleted = percentageCompleted;
        }

        public string StatusText { get; private set; }

        public int PercentageCompleted { get; private set; }
    }

    /// <summary>Raised when the navigator shows a view, or when a view asks the wizard to refresh its buttons.</summary>
    public partial class ViewActivatedEventArgs : EventArgs
    {
        public ViewActivatedEventArgs(FormView formView)
        {
            FormView = formView;
        }

        /// <summary>The shown view.</summary>
        public FormView FormView { get; private set; }

        /// <summary>The moves the shown view allows; Nothing when no view is shown or it tells none.</summary>
        public IWizardViewTransition View
        {
            get { return FormView as IWizardViewTransition; }
        }
    }
}
