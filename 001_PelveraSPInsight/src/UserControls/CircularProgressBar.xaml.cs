/*
 * Shows a spinning busy indicator. When the spinner loads, four dots are placed on a small circle.
 * While the control is visible, a DispatcherTimer rotates the spinner by 36 degrees on each tick.
 * The timer starts when the control becomes visible and stops when it is hidden or unloaded.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Threading;

namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Interaction logic for CircularProgressBar.xaml
    /// </summary>
    public partial class CircularProgressBar : UserControl
    {
        /// <summary>
        /// The timer runs at ContextIdle priority, so ticks wait behind higher-priority dispatcher
        /// work. At 75 ms per tick, one full turn takes 10 ticks, which is 750 ms.
        /// </summary>
        private readonly DispatcherTimer _timer;

        public CircularProgressBar()
        {
            InitializeComponent();

            _timer = new DispatcherTimer(DispatcherPriority.ContextIdle, Dispatcher)
                   {
                       Interval = new TimeSpan(0, 0, 0, 0, 75)
                   };
        }

        /// <summary>
        /// The handler is attached here and detached in StopTimer, so start and stop are meant to
        /// alternate and keep a single subscription.
        /// </summary>
        private void StartTimer()
        {
            _timer.Tick += HandleAnimationTick;
            _timer.Start();
        }

        private void StopTimer()
        {
            _timer.Stop();
            _timer.Tick -= HandleAnimationTick;
        }

        private void HandleAnimationTick(object sender, EventArgs e)
        {
            SpinnerRotate.Angle = (SpinnerRotate.Angle + 36) % 360;
        }

        private void Spinner_Loaded(object sender, RoutedEventArgs e)
        {
            // The dots sit at angles π + i·π/5 for i = 0, 2, 4 and 6, which is 72 degrees apart.
            // They lie on a circle of radius 5 centred at (5, 5); for i = 0, sin π = 0 and cos π =
            // −1, which gives Left 5 and Top 0.
            Position(_c0, Math.PI, 0, Math.PI / 5);
            Position(_c1, Math.PI, 2, Math.PI / 5);
            Position(_c2, Math.PI, 4, Math.PI / 5);
            Position(_c3, Math.PI, 6, Math.PI / 5);
        }
        // Places the ellipse dots around a circle.
        void Position(Ellipse ellipse, double offsetAngle, double i, double PI8)
        {
            ellipse.SetValue(Canvas.LeftProperty, 5 + Math.Sin(offsetAngle + (i * PI8)) * 5);
            ellipse.SetValue(Canvas.TopProperty, 5 + Math.Cos(offsetAngle + (i * PI8)) * 5);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            StopTimer();
        }

        private void UserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            bool changedToVisible = (bool)e.NewValue;
            if (changedToVisible)
            {
                StartTimer();
            }
            else
            {
                StopTimer();
            }
        }
    }
}
