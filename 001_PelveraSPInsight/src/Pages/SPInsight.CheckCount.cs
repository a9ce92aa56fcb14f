/*
 * Holds two small types: Test carries only a name, and CheckCount exposes a task count that starts
 * at 10 and raises a property-change notification whenever it is set.
 */
using System.Windows;
using System.Windows.Controls;
using Pelvera.SPInsight.Core;

namespace Pelvera.SPInsight.Pages
{
    public class Test
    {
        public string Name { get; set; }
    }

    public class CheckCount : ViewModelBase
    {
        public int TaskCountCheck
        {
            get
            {
                return _taskCount;
            }
            set
            {
                _taskCount = value;
                // Notifies on every assignment, even when the value is unchanged.
                OnPropertyChanged("TaskCountCheck");
            }
        }
        private int _taskCount = 10;

    }
}
