// The names the hub and the main window use for the runner's elements: the ones the layout has are
// pointed at it, the others are made on first use and shown in the panel of their kind.
using System.Collections.Generic;
using System.Windows.Controls;

namespace Pelvera.SPInsight.UserControls
{
    public partial class CompareTaskRunner
    {
        public TextBlock TaskNameText { get { return txtTaskName; } }
        public Button TaskEndButton { get { return btnCancel; } }
        public ProgressBar OverallProgressBar { get { return pbOverall; } }
        public ProgressBar SourceProgressBar { get { return pbSource; } }
        public ProgressBar TargetProgressBar { get { return pbTarget; } }
        public TextBlock SourceSiteText { get { return txtSourceSite; } }
        public TextBlock TargetSiteText { get { return txtTargetSite; } }
        public TextBlock SourceStatusText { get { return txtSourceMessage; } }
        public TextBlock TargetStatusText { get { return txtTargetMessage; } }
        public TextBlock PercentageText { get { return txtOverallCount; } }

        public TextBlock txtTaskDescription { get { return DescriptionText; } }

        private readonly Dictionary<string, System.Windows.UIElement> madeParts = new Dictionary<string, System.Windows.UIElement>();

        private T Made<T>(string name, Panel panel) where T : System.Windows.UIElement, new()
        {
            System.Windows.UIElement element;
            if (!madeParts.TryGetValue(name, out element))
            {
                element = new T();
                madeParts[name] = element;
                panel.Children.Add(element);
            }
            return (T)element;
        }

        public TextBlock DescriptionText { get { return Made<TextBlock>("DescriptionText", pnlHeader); } }
        public TextBlock lblLogo { get { return Made<TextBlock>("lblLogo", pnlStatus); } }
        public TextBlock lbllogofooter { get { return Made<TextBlock>("lbllogofooter", pnlStatus); } }
        public Label RunTimeLabel { get { return Made<Label>("RunTimeLabel", pnlElapsedTime); } }
        public TextBlock TimeRemainingText { get { return Made<TextBlock>("TimeRemainingText", pnlElapsedTime); } }
        public TextBlock SourceItemsToProcessText { get { return Made<TextBlock>("SourceItemsToProcessText", pnlSourceProgress); } }
        public TextBlock SourceItemsProcessedText { get { return Made<TextBlock>("SourceItemsProcessedText", pnlSourceProgress); } }
        public TextBlock SourceItemsRemainingText { get { return Made<TextBlock>("SourceItemsRemainingText", pnlSourceProgress); } }
        public TextBlock SourceListsToProcessText { get { return Made<TextBlock>("SourceListsToProcessText", pnlSourceProgress); } }
        public TextBlock SourceListsProcessedText { get { return Made<TextBlock>("SourceListsProcessedText", pnlSourceProgress); } }
        public TextBlock SourceListsRemainingText { get { return Made<TextBlock>("SourceListsRemainingText", pnlSourceProgress); } }
        public TextBlock SourceListItemsToProcessText { get { return Made<TextBlock>("SourceListItemsToProcessText", pnlSourceProgress); } }
        public TextBlock SourceListItemsProcessedText { get { return Made<TextBlock>("SourceListItemsProcessedText", pnlSourceProgress); } }
        public TextBlock SourceListItemsRemainingText { get { return Made<TextBlock>("SourceListItemsRemainingText", pnlSourceProgress); } }
        public TextBlock TargetItemsToProcessText { get { return Made<TextBlock>("TargetItemsToProcessText", pnlProgress); } }
        public TextBlock TargetItemsProcessedText { get { return Made<TextBlock>("TargetItemsProcessedText", pnlProgress); } }
        public TextBlock TargetItemsRemainingText { get { return Made<TextBlock>("TargetItemsRemainingText", pnlProgress); } }
        public TextBlock TargetListsToProcessText { get { return Made<TextBlock>("TargetListsToProcessText", pnlProgress); } }
        public TextBlock TargetListsProcessedText { get { return Made<TextBlock>("TargetListsProcessedText", pnlProgress); } }
        public TextBlock TargetListsRemainingText { get { return Made<TextBlock>("TargetListsRemainingText", pnlProgress); } }
        public TextBlock TargetListItemsToProcessText { get { return Made<TextBlock>("TargetListItemsToProcessText", pnlProgress); } }
        public TextBlock TargetListItemsProcessedText { get { return Made<TextBlock>("TargetListItemsProcessedText", pnlProgress); } }
        public TextBlock TargetListItemsRemainingText { get { return Made<TextBlock>("TargetListItemsRemainingText", pnlProgress); } }
        public StackPanel OverallStatusPanel { get { return Made<StackPanel>("OverallStatusPanel", pnlStatus); } }
        public StackPanel ListStatusPanel { get { return Made<StackPanel>("ListStatusPanel", pnlStatus); } }
        public StackPanel ContentTypesStatusPanel { get { return Made<StackPanel>("ContentTypesStatusPanel", pnlStatus); } }
        public StackPanel EventReceiversStatusPanel { get { return Made<StackPanel>("EventReceiversStatusPanel", pnlStatus); } }
        public StackPanel ColumnsStatusPanel { get { return Made<StackPanel>("ColumnsStatusPanel", pnlStatus); } }
        public StackPanel FormsStatusPanel { get { return Made<StackPanel>("FormsStatusPanel", pnlStatus); } }
        public StackPanel CustomActionsStatusPanel { get { return Made<StackPanel>("CustomActionsStatusPanel", pnlStatus); } }
        public StackPanel ViewsStatusPanel { get { return Made<StackPanel>("ViewsStatusPanel", pnlStatus); } }
        public StackPanel WorkflowsStatusPanel { get { return Made<StackPanel>("WorkflowsStatusPanel", pnlStatus); } }
        public StackPanel PermissionsStatusPanel { get { return Made<StackPanel>("PermissionsStatusPanel", pnlStatus); } }
        public StackPanel MetadataStatusPanel { get { return Made<StackPanel>("MetadataStatusPanel", pnlStatus); } }
    }
}
