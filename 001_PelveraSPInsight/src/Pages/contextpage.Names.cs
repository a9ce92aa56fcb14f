using System.Collections.ObjectModel;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// The context page's frame, pages and header elements under the other names the pages,
    /// the dialogs and the shared resources read them by; each name points at the one element
    /// or page it stands for.
    /// </summary>
    public partial class contextPage
    {
        /// <summary>The page frame, under the names the pages and dialogs navigate it by.</summary>
        internal Frame frame
        {
            get { return contextFrame; }
        }

        internal Frame FrameReportDesign
        {
            get { return contextFrame; }
        }

        internal Frame reportNav
        {
            get { return contextFrame; }
        }

        internal Frame contentFrame
        {
            get { return contextFrame; }
        }

        internal Frame dashboardFrame
        {
            get { return contextFrame; }
        }

        internal Frame viewReportFrame
        {
            get { return contextFrame; }
        }

        internal Frame AppFrame
        {
            get { return contextFrame; }
        }

        internal Frame reportFrame
        {
            get { return contextFrame; }
        }

        internal Frame ReportFrame
        {
            get { return contextFrame; }
        }

        /// <summary>The report page (its category pages and tabs).</summary>
        internal NewReport tasks
        {
            get { return newReport; }
        }

        /// <summary>The dashboard of the connected site.</summary>
        internal ContextDashBoard dashboard
        {
            get { return cDashborad; }
        }

        internal ContextDashBoard _DashboardPage
        {
            get { return cDashborad; }
        }

        internal ContextDashBoard classics_HomePage
        {
            get { return cDashborad; }
        }

        internal Grid mainGrid
        {
            get { return contextGrid; }
        }

        /// <summary>The side menu border.</summary>
        internal Border HomeSideragrid
        {
            get { return menuBorder; }
        }

        internal Border border
        {
            get { return menuBorder; }
        }

        /// <summary>The site and user panel of the header, hidden while a report is shown.</summary>
        internal StackPanel viewReportInfo
        {
            get { return siteInfoPanel; }
        }

        /// <summary>The name of the report shown.</summary>
        internal TextBlock txtTitle
        {
            get { return reportNameTextBlock; }
        }

        internal TextBlock breadCrumbName
        {
            get { return reportNameTextBlock; }
        }

        internal TextBlock taskName
        {
            get { return reportNameTextBlock; }
        }

        internal TextBlock reportTitle
        {
            get { return reportNameTextBlock; }
        }

        internal TextBlock reportNameTextBox
        {
            get { return reportNameTextBlock; }
        }

        /// <summary>The side menu list (index 2 opens the reports).</summary>
        internal ListBox dataCollection
        {
            get { return contextListBox; }
        }

        internal ListBox navigation
        {
            get { return contextListBox; }
        }

        internal ListBox cmbSPMenu
        {
            get { return contextListBox; }
        }

        internal ListBox SiteMenu
        {
            get { return contextListBox; }
        }

        internal ListBox MenuList
        {
            get { return contextListBox; }
        }

        internal ListBox tabControl
        {
            get { return contextListBox; }
        }

        /// <summary>The connect page of the site.</summary>
        internal ConnectAgent connectAgent
        {
            get { return mainpage; }
        }

        internal ConnectAgent mainScreen
        {
            get { return mainpage; }
        }

        /// <summary>The task settings of the connection (source site and agent).</summary>
        internal TaskSettings sourceConnection
        {
            get { return currentTask; }
        }

        internal TaskSettings taskSettings
        {
            get { return currentTask; }
        }

        internal TaskSettings breadCrumbFrame
        {
            get { return currentTask; }
        }

        internal TaskSettings currentConnection
        {
            get { return currentTask; }
        }

        /// <summary>The connected user (Tag holds the name).</summary>
        internal TextBlock upassword
        {
            get { return txtUserName; }
        }

        /// <summary>The report page, under the name the notification center creates it by.</summary>
        internal NewReport reportDesignPage
        {
            get { return newReport; }
            set { newReport = value; }
        }

        /// <summary>The page the frame shows; setting it navigates there.</summary>
        internal object ContentPage
        {
            get { return contextFrame.Content; }
            set { contextFrame.Navigate(value); }
        }

        /// <summary>Removes the report crumb a finished report view leaves (CleanHistoryBreadCrumb).</summary>
        internal void ccr()
        {
            CleanHistoryBreadCrumb();
        }

        /// <summary>The parts the task board and the history page reach through Home.connectAgent:
        /// the reports page, the connection, the frame, the menu, the history page and the
        /// scheduled jobs page (created as the menu creates it).</summary>
        internal NewReport objReports { get { return newReport; } set { newReport = value; } }
        internal ConnectAgent objConnection { get { return mainpage; } }
        internal Frame frmReports { get { return contextFrame; } }
        internal ListBox tabControlHome { get { return contextListBox; } }
        internal HistoryPage frmMain { get { return historypage; } }
        internal ManageScheduleJobs schedulejobs { get { return jobsettings ?? (jobsettings = new ManageScheduleJobs(mainpage)); } }

        /// <summary>The actions offered for the connection (for example "Reconnect").</summary>
        internal ObservableCollection<ActionItem> ActionItems { get; } = new ObservableCollection<ActionItem>();
    }
}
