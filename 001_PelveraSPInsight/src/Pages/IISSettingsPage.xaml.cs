/*
 * Edits the list of IIS log locations, each a front-end server paired with a log folder path. On
 * each Loaded event, the stored settings are read into an in-memory list bound to the list view.
 * Add and Remove change the shown list and rebind it, and OK writes the bound entries to an
 * IISSettings instance, saves them and navigates back. The constructor used decides where OK and
 * Cancel return: the Connect page's settings page or the welcome page's data page.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Forms;
using Pelvera.SPInsight.Core;
using Pelvera.SPInsight.Core.Models;
using static Pelvera.Windows.Application.Logging.ErrorLog;

namespace Pelvera.SPInsight.Pages
{
    /// <summary>
    /// Interaction logic for IISSettingsPage.xaml
    /// </summary>
    public partial class IISSettingsPage : Page
    {
        IISSettings _iisSettings;
        /// <summary>
        /// Working copy shown in listview_IIS; its entries are IISSettingInfo objects, copied to
        /// and from IISSettings.IISSettingsClass on save and load.
        /// </summary>
        List<Pelvera.SPInsight.Core.IISSettingInfo> _iisSettingList = new List<Pelvera.SPInsight.Core.IISSettingInfo>();
        Connect _connect;
        internal WelcomePage _welcome;

        /// <summary>
        /// Each constructor sets only one of _connect and _welcome, and ButtonOk_Click and
        /// ButtonCancel_Click check _connect first to choose the page to return to.
        /// </summary>
        public IISSettingsPage(Connect connect)
        {
            _connect = connect;
            InitializeComponent();
        }
        public IISSettingsPage(WelcomePage welcomePage)
        {
            _welcome = welcomePage;
            InitializeComponent();
        }

        private void ButtonAdd_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                IISSettingInfo IISSetting = new IISSettingInfo();
                bool exists = false;
                IISSetting.frontEndServer = servername_text.Text;
                IISSetting.IISPath = logpath_text.Text;

                // An entry is added only when both boxes are filled and no existing entry has both
                // the same server and the same path, compared case-sensitively. Otherwise nothing
                // is added, but the list is still rebound and both boxes are cleared.
                if (servername_text.Text != "" && logpath_text.Text != "")
                {
                    if (_iisSettingList.Count > 0)
                    {
                        foreach (Pelvera.SPInsight.Core.IISSettingInfo eachSetting in _iisSettingList)
                        {
                            if (eachSetting.frontEndServer.Equals(IISSetting.frontEndServer) && eachSetting.IISPath.Equals(IISSetting.IISPath))
                            {
                                exists = true;
                            }
                        }
                    }

                    if (!exists)
                        _iisSettingList.Add(IISSetting);

                }
                // A List<T> raises no change notifications, so ItemsSource is cleared and set
                // again to make the view show the new entry; the default view is then grouped by a
                // Type property.
                listview_IIS.ItemsSource = null;
                listview_IIS.ItemsSource = _iisSettingList;
                var view = (CollectionView)CollectionViewSource.GetDefaultView(listview_IIS.ItemsSource);
                var groupDescription = new PropertyGroupDescription("Type");
                view.GroupDescriptions.Add(groupDescription);
                servername_text.Clear();
                logpath_text.Clear();
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISSettingsPage", "Add_Click()", ex.Message);
            }
        }

        private void ButtonRemove_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Rebuilds the shown list from the view's current items minus the selected ones
                // and drops the same objects from _iisSettingList, then binds the copy. After a
                // removal, listview_IIS therefore shows a list other than _iisSettingList.
                List<Pelvera.SPInsight.Core.IISSettingInfo> iisSetting = new List<IISSettingInfo>();
                foreach (Pelvera.SPInsight.Core.IISSettingInfo eachSetting in listview_IIS.Items)
                {
                    iisSetting.Add(eachSetting);
                }
                foreach (Pelvera.SPInsight.Core.IISSettingInfo eachSetting in listview_IIS.SelectedItems)
                {
                    iisSetting.Remove(eachSetting);
                    _iisSettingList.Remove(eachSetting);
                }
                listview_IIS.ItemsSource = null;
                listview_IIS.ItemsSource = iisSetting;
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISSettingsPage", "ButtonRemove_Click()", ex.Message);
            }
        }

        private void ButtonSelect_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                FolderBrowserDialog dialog = new FolderBrowserDialog();
                dialog.Description = "Some description here...";
                // Only an OK result fills the path box; cancelling the dialog leaves the typed
                // path unchanged.
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    logpath_text.Text = dialog.SelectedPath;
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISSettingsPage", "Select_Click()", ex.Message);
            }
        }

        private void ButtonOk_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_iisSettings != null)
                {
                    _iisSettings = IISSettings.CreateInstance(true);
                }

                // Saves what the view currently shows: _iisSettingList after a load or add, and
                // the copy made by ButtonRemove_Click after a removal. If ItemsSource is not a
                // List<IISSettingInfo>, no entries are added, but Save is still called.
                List<IISSettingInfo> list = listview_IIS.ItemsSource as List<IISSettingInfo>;
                if (list != null)
                {
                    foreach (IISSettingInfo IISSetting in list)
                    {
                        IISSettings.IISSettingsClass iisSettingNew = new IISSettings.IISSettingsClass();
                        iisSettingNew.FrontEndServer = IISSetting.frontEndServer;
                        iisSettingNew.IISPath = IISSetting.IISPath;

                        _iisSettings.IISLogList.Add(iisSettingNew);
                    }
                }
                _iisSettings.Save();
                servername_text.Text = "";
                logpath_text.Text = "";

                if (_connect != null)
                {
                    _connect.ConnectFrame.Navigate(_connect.settings);
                }
                else
                {
                    _welcome.HomeMainFrame.Navigate(_welcome.welcomePageData);
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISSettingsPage", "ButtonOk_Click()", ex.Message);
            }
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                if (_connect != null)
                {
                    _connect.ConnectFrame.Navigate(_connect.settings);
                }
                else
                {
                    _welcome.HomeMainFrame.Navigate(_welcome.welcomePageData);
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISSettingsPage", "ButtonCancel_Click()", ex.Message);
            }
        }

        /// <summary>
        /// Reads stored settings with CreateInstance(false) and copies each IISSettingsClass into
        /// an IISSettingInfo for display. When that call returns null, IISSettings._filePath is set
        /// to the config folder, a new instance is made with CreateInstance(true), and the list
        /// view is not rebound.
        /// </summary>
        public void Load()
        {
            try
            {
                _iisSettings = IISSettings.CreateInstance(false);
                if (_iisSettings != null)
                {
                    listview_IIS.ItemsSource = null;
                    _iisSettingList.Clear();
                    foreach (var IISSetting in _iisSettings.IISLogList)
                    {
                        IISSettingInfo iisSetNew = new IISSettingInfo();
                        iisSetNew.frontEndServer = IISSetting.FrontEndServer;
                        iisSetNew.IISPath = IISSetting.IISPath;
                        // The list is rebuilt from the stored entries on each Loaded event.
                        _iisSettingList.Add(iisSetNew);
                    }
                    listview_IIS.ItemsSource = _iisSettingList;
                    var view = (CollectionView)CollectionViewSource.GetDefaultView(listview_IIS.ItemsSource);
                    var groupDescription = new PropertyGroupDescription("Type");
                    view.GroupDescriptions.Add(groupDescription);
                }
                else
                {
                    string path = Pelvera.SPInsight.Core.TaskManagerBase.ConfigFolderPath;
                    IISSettings._filePath = path;
                    _iisSettings = IISSettings.CreateInstance(true);
                }
            }
            catch (Exception ex)
            {
                ActiveErrorLogWriter.WriteToLog("IISSettingsPage", "Load()", ex.Message);
            }
        }

        /// <summary>
        /// Runs on each Loaded, so whenever stored settings are found, returning to the page drops
        /// unsaved additions and removals and shows the saved entries again.
        /// </summary>
        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            Load();
        }
    }
}
