/*
 * Holds the data and display settings for the dashboard charts, and each property setter calls
 * OnPropertyChanged with the property's name so bound views re-read it. Four observable
 * collections supply the web application, quota, page hit and top visit charts. Each collection is
 * paired with its own lock object, and the constructor registers each pair for cross-thread
 * collection synchronization, so other code can fill a collection off the UI thread while holding
 * its lock. DelegateCommand adapts a pair of delegates to ICommand.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Data;
using Pelvera.SPInsight.Core;
using De.TorstenMandelkow.MetroChart;
using Pelvera.SPInsight.Pages;

namespace Pelvera.SPInsight.ViewModel
{
    public class DashBoardViewModel : ViewModelBase
    {
        #region Commands
        /// <summary>
        /// Not assigned in the constructor, so it stays null until code outside this class sets it.
        /// </summary>
        public DelegateCommand AddSeriesCommand { get; set; }
        #endregion
        #region Properties
        /// <summary>
        /// These option lists and Palettes are also not created here; they stay null until
        /// assigned.
        /// </summary>
        public ObservableCollection<string> ChartTypes { get; set; }
        public List<double> FontSizes { get; set; }
        public List<double> DoughnutInnerRadiusRatios { get; set; }
        public Dictionary<string, ResourceDictionaryCollection> Palettes { get; set; }
        public List<string> SelectionBrushes { get; set; }
        public string SelectedChartType { get { return selectedChartType; } set { selectedChartType = value; OnPropertyChanged("SelectedChartType"); } }
        public object SelectedPalette { get { return selectedPalette; } set { selectedPalette = value; OnPropertyChanged("SelectedPalette"); } }
        public string ChartTitleForWebApplication { get { return chartTitleForWebApplication; } set { chartTitleForWebApplication = value; OnPropertyChanged("ChartTitleForWebApplication"); } }
        public string ChartSubTitleForWebApplication { get { return chartSubTitleForWebApplication; } set { chartSubTitleForWebApplication = value; OnPropertyChanged("ChartSubTitleForWebApplication"); } }
        public string ChartTitleForQuota { get { return chartTitleForQuota; } set { chartTitleForQuota = value; OnPropertyChanged("ChartTitleForQuota"); } }
        public string ChartSubTitleForQuota { get { return chartSubTitleForQuota; } set { chartSubTitleForQuota = value; OnPropertyChanged("ChartSubTitleForQuota"); } }
        public string ChartTitleForTopVisits { get { return chartTitleForTopVisits; } set { chartTitleForTopVisits = value; OnPropertyChanged("ChartTitleForTopVisits"); } }
        public string ChartSubTitleForTopVisits { get { return chartSubTitleForTopVisits; } set { chartSubTitleForTopVisits = value; OnPropertyChanged("ChartSubTitleForTopVisits"); } }
        public string ChartTitleForPageHits { get { return chartTitleForPageHits; } set { chartTitleForPageHits = value; OnPropertyChanged("ChartTitleForPageHits"); } }
        public string ChartSubTitleForPageHits { get { return chartSubTitleForPageHits; } set { chartSubTitleForPageHits = value; OnPropertyChanged("ChartSubTitleForPageHits"); } }
        public string SelectedBrush { get { return selectedBrush; } set { selectedBrush = value; OnPropertyChanged("SelectedBrush"); } }
        /// <summary>
        /// Raises a second notification, named SelectedDoughnutInnerRadiusRatioString, so any
        /// binding on that name re-reads together with the ratio.
        /// </summary>
        public double SelectedDoughnutInnerRadiusRatio { get { return selectedDoughnutInnerRadiusRatio; } set { selectedDoughnutInnerRadiusRatio = value; OnPropertyChanged("SelectedDoughnutInnerRadiusRatio"); OnPropertyChanged("SelectedDoughnutInnerRadiusRatioString"); } }
        public ObservableCollection<PieChartNotification> PieChartForWebApplication { get { return pieChartForWebApplication; } set { pieChartForWebApplication = value; OnPropertyChanged("PieChartForWebApplication"); } }
        /// <summary>
        /// Despite the PieChart name, this collection holds ColumnChartNotification items.
        /// </summary>
        public ObservableCollection<ColumnChartNotification> PieChartForPageHits { get { return pieChartForPageHits; } set { pieChartForPageHits = value; OnPropertyChanged("PieChartForPageHits"); } }
        public ObservableCollection<PieChartNotification> PieChartForQuota { get { return pieChartForQuota; } set { pieChartForQuota = value; OnPropertyChanged("PieChartForQuota"); } }
        public ObservableCollection<UserContribution> BarChartForTopVisits { get { return barChartForTopVisits; } set { barChartForTopVisits = value; OnPropertyChanged("BarChartForTopVisits"); } }
        #endregion
        #region Instance Fields
        private string selectedChartType;
        private object selectedPalette;
        private ObservableCollection<PieChartNotification> pieChartForWebApplication;
        private ObservableCollection<ColumnChartNotification> pieChartForPageHits;
        private ObservableCollection<PieChartNotification> pieChartForQuota;
        private ObservableCollection<UserContribution> barChartForTopVisits;
        /// <summary>
        /// These are internal so other classes in the assembly can lock them. Any thread that
        /// changes a chart collection must hold that collection's matching lock object, because WPF
        /// takes the same lock when it reads the collection.
        /// </summary>
        internal object lockPieChartForWebApplication = new object();
        internal object lockPieChartForQuota = new object();
        internal object lockPieChartForPageHits = new object();
        internal object lockBarChartForTopVisits = new object();
        string chartTitleForWebApplication = "";
        string chartSubTitleForWebApplication = "";
        string chartTitleForQuota = "";
        string chartSubTitleForQuota = "";
        string chartTitleForTopVisits = "";
        string chartSubTitleForTopVisits = "";
        string chartTitleForPageHits = "";
        string chartSubTitleForPageHits = "";
        private string selectedBrush;
        /// <summary>
        /// Defaults to 0.75 until a different ratio is selected.
        /// </summary>
        private double selectedDoughnutInnerRadiusRatio = 0.75;
        #endregion
        #region Constructor
        public DashBoardViewModel()
        {
            // Assigning through the properties sets the backing fields first, which the
            // registration calls below read; those fields are null before this point.
            PieChartForWebApplication = new ObservableCollection<PieChartNotification>();
            PieChartForQuota = new ObservableCollection<PieChartNotification>();
            PieChartForPageHits = new ObservableCollection<ColumnChartNotification>();
            BarChartForTopVisits = new ObservableCollection<UserContribution>();

            // Registration applies only to the collection instances created above. A collection
            // assigned later through a setter is not registered by this constructor.
            BindingOperations.EnableCollectionSynchronization(pieChartForWebApplication, lockPieChartForWebApplication);
            BindingOperations.EnableCollectionSynchronization(pieChartForQuota, lockPieChartForQuota);
            BindingOperations.EnableCollectionSynchronization(pieChartForPageHits, lockPieChartForPageHits);
            BindingOperations.EnableCollectionSynchronization(barChartForTopVisits, lockBarChartForTopVisits);
        }
        #endregion
        #region Instance Properties
        bool isRowColumnSwitched = false;
        public bool IsRowColumnSwitched
        {
            get { return isRowColumnSwitched; }
            set { isRowColumnSwitched = value; OnPropertyChanged("IsRowColumnSwitched"); }
        }

        bool isLegendVisible = true;
        public bool IsLegendVisible
        {
            get { return isLegendVisible; }
            set { isLegendVisible = value; OnPropertyChanged("IsLegendVisible"); }
        }

        bool isTitleVisible = true;
        public bool IsTitleVisible
        {
            get { return isTitleVisible; }
            set { isTitleVisible = value; OnPropertyChanged("IsTitleVisible"); }
        }

        /// <summary>
        /// Defaults to 11, which SelectedFontSizeString renders as "11px".
        /// </summary>
        double selectedFontSize = 11;
        public double SelectedFontSize
        {
            get { return selectedFontSize; }
            // Also notifies SelectedFontSizeString, because that value is derived from this one
            // and has no setter of its own.
            set { selectedFontSize = value; OnPropertyChanged("SelectedFontSize"); OnPropertyChanged("SelectedFontSizeString"); }
        }

        public string SelectedFontSizeString
        {
            // Uses the current culture's number format, so a size of 10.5 becomes "10.5px" or
            // "10,5px" depending on the culture.
            get { return SelectedFontSize.ToString() + "px"; }
        }

        object selectedItem;
        public object SelectedItem
        {
            get { return selectedItem; }
            set { selectedItem = value; OnPropertyChanged("SelectedItem"); }
        }
        #endregion
    }


    /// <summary>
    /// Lets a view model expose an action, and an optional enable check, as a command that buttons
    /// or menu items can bind to.
    /// </summary>
    public class DelegateCommand : System.Windows.Input.ICommand
    {
        private readonly Predicate<object> _canExecute;
        private readonly Action<object> _execute;

        public event EventHandler CanExecuteChanged;

        /// <summary>
        /// Passes a null predicate, so commands built with this constructor can always execute.
        /// </summary>
        public DelegateCommand(Action<object> execute)
            : this(execute, null)
        {
        }

        public DelegateCommand(Action<object> execute, Predicate<object> canExecute)
        {
            _execute = execute;
            _canExecute = canExecute;
        }

        /// <summary>
        /// WPF calls this to enable or disable bound controls, passing the control's command
        /// parameter.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            if (_canExecute == null)
            {
                // With no predicate, the command counts as always executable.
                return true;
            }

            return _canExecute(parameter);
        }

        public void Execute(object parameter)
        {
            // A null execute delegate given to the constructor throws NullReferenceException here,
            // when the command runs rather than when it is built.
            _execute(parameter);
        }

        /// <summary>
        /// Nothing in this class calls this method. Callers must call it after changing state that
        /// the predicate reads, so bound controls query CanExecute again.
        /// </summary>
        public void RaiseCanExecuteChanged()
        {
            if (CanExecuteChanged != null)
            {
                CanExecuteChanged(this, EventArgs.Empty);
            }
        }
    }
}
