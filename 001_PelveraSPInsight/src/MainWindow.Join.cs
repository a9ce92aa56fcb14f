using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using Microsoft.Windows.Controls.Ribbon;
using Pelvera.SPInsight.Core.Models;
using Pelvera.SPInsight.UserControls;

namespace Pelvera.SPInsight
{
    /// <summary>
    /// MainWindow has no XAML (Home, the window App shows, derives from it): the elements its
    /// generated connection code expects are created here, by connection id, and handed to
    /// Connect, which names them and wires their handlers as the compiled XAML would.
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>Set once the elements are connected.</summary>
        private bool ihO4r;

        /// <summary>The element type of each connection id of Connect (index 0 unused; null: none).</summary>
        private static readonly Type[] ConnectedElementTypes =
        {
            null,
            typeof(MainWindow), typeof(Grid), typeof(Grid), typeof(Button), typeof(ListBox), typeof(ListBoxItem),
            typeof(ListBoxItem), typeof(ListBoxItem), typeof(Grid), typeof(DockPanel), typeof(StackPanel), typeof(TextBlock),
            typeof(StackPanel), typeof(StackPanel), typeof(StackPanel), typeof(TextBlock), typeof(TextBlock), typeof(StackPanel),
            typeof(Button), typeof(StackPanel), typeof(Grid), typeof(Button), typeof(Button), typeof(Button),
            typeof(Button), typeof(Grid), typeof(TextBlock), typeof(TextBlock), typeof(TextBlock), typeof(TextBlock),
            typeof(Button), typeof(TextBlock), typeof(Button), typeof(TextBlock), typeof(StackPanel), typeof(TextBox),
            typeof(TextBlock), typeof(Button), typeof(Grid), typeof(Ribbon), null, typeof(RibbonTab),
            typeof(RibbonGroup), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup), typeof(RibbonButton), typeof(RibbonButton),
            typeof(RibbonButton), typeof(RibbonGroup), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup),
            typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup), typeof(CheckBox), typeof(CheckBox), typeof(CheckBox),
            typeof(CheckBox), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup),
            typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonButton), typeof(RibbonGroup),
            typeof(RibbonButton), typeof(Grid), typeof(Border), typeof(TabControl), typeof(TabItem), null,
            typeof(System.Windows.Controls.ListView), typeof(GridView), typeof(Loading), typeof(TabItem), null, typeof(System.Windows.Controls.ListView),
            typeof(GridView), typeof(System.Windows.Controls.ListView), typeof(Loading), typeof(GridSplitter), typeof(Border), typeof(Grid),
            typeof(Border), typeof(Grid), typeof(TextBlock), typeof(Button), typeof(Button), typeof(System.Windows.Controls.ListView),
            typeof(GridView), null, typeof(DockPanel), typeof(ToggleButton), typeof(ToggleButton), typeof(ToggleButton),
            typeof(ToggleButton), typeof(DockPanel), typeof(DockPanel), typeof(TextBlock), typeof(ProgressBar), typeof(ResizeGrip),
            typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel),
            typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel), typeof(DockPanel),
        };

        public void InitializeComponent()
        {
            if (ihO4r)
            {
                return;
            }
            for (int connectionId = 1; connectionId < ConnectedElementTypes.Length; connectionId++)
            {
                Type elementType = ConnectedElementTypes[connectionId];
                if (elementType != null)
                {
                    Connect(connectionId, elementType == typeof(MainWindow) ? this : Activator.CreateInstance(elementType));
                }
            }
            ihO4r = true;
        }

        /// <summary>The ribbon's application button: opens the backstage (account, help, licence).</summary>
        private void ShowBackstage_Click(object sender, RoutedEventArgs e)
        {
            gmj.Visibility = Visibility.Collapsed;
            gll.Visibility = Visibility.Visible;
            LoadLicenseInformation();
        }

        private void NewTask_Click(object sender, RoutedEventArgs e)
        {
            LaunchNewTask(TaskType.T101);
        }

        private void RunTask_Click(object sender, RoutedEventArgs e)
        {
            TaskViewModel objTask = gng.SelectedItem as TaskViewModel;
            if (objTask != null)
            {
                RunNowTask(objTask.TaskName, objTask.Tag, objTask.TaskDescription);
            }
        }
    }
}
