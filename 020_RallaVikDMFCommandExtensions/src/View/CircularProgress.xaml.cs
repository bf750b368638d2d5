/*
 * Runs a spinner: nine ellipses are placed on a circle when the control loads. While the control
 * is visible, a dispatcher timer turns SpinnerRotate by 36 degrees every 75 milliseconds. The
 * timer starts when visibility becomes true and stops when it becomes false or the control
 * unloads.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Windows.Threading;
using Application = System.Windows.Application;

namespace RallaVik.DMF.CommandExtensions.View
{
    public partial class CircularProgress : UserControl
    {
        private readonly DispatcherTimer _animationTimer;

        public CircularProgress()
        {
            InitializeComponent();

            LayoutRoot.ToolTip = $"{Application.Current.Resources["_DMF_P43_PleaseWait"]}...";

            // ContextIdle priority lets ticks wait behind other pending dispatcher work. At 75 ms
            // and 36 degrees a tick, one full turn takes ten ticks, or 750 ms.
            _animationTimer = new DispatcherTimer(DispatcherPriority.ContextIdle, Dispatcher)
            {
                Interval = new TimeSpan(0, 0, 0, 0, 75),
            };
        }

        private void Start()
        {
            _animationTimer.Tick += AnimationTimerTick;
            _animationTimer.Start();
        }

        private void Stop()
        {
            _animationTimer.Stop();
            // Removing the handler undoes the subscription added in Start, so a later Start
            // attaches it afresh.
            _animationTimer.Tick -= AnimationTimerTick;
        }

        private void AnimationTimerTick(object sender, EventArgs e)
        {
            SpinnerRotate.Angle = (SpinnerRotate.Angle + 36) % 360;
        }

        private void CircularProgress_Loaded(object sender, RoutedEventArgs e)
        {
            // The step is 2π/10, or 36 degrees, which gives ten slots; C0 to C8 fill nine of them,
            // so one slot stays empty. The π offset puts C0 at the top.
            SetPosition(C0, Math.PI, 0, 2 * Math.PI / 10.0);
            SetPosition(C1, Math.PI, 1, 2 * Math.PI / 10.0);
            SetPosition(C2, Math.PI, 2, 2 * Math.PI / 10.0);
            SetPosition(C3, Math.PI, 3, 2 * Math.PI / 10.0);
            SetPosition(C4, Math.PI, 4, 2 * Math.PI / 10.0);
            SetPosition(C5, Math.PI, 5, 2 * Math.PI / 10.0);
            SetPosition(C6, Math.PI, 6, 2 * Math.PI / 10.0);
            SetPosition(C7, Math.PI, 7, 2 * Math.PI / 10.0);
            SetPosition(C8, Math.PI, 8, 2 * Math.PI / 10.0);
        }

        private void SetPosition(Ellipse ellipse, double offset, double posOffSet, double step)
        {
            // Radius 50 around (50, 50): C0 at angle π gets Left 50 and Top 0, and C1 at π plus 36
            // degrees gets Left about 20.6 and Top about 9.5.
            ellipse.SetValue(Canvas.LeftProperty, 50.0 + Math.Sin(offset + (posOffSet * step)) * 50);
            ellipse.SetValue(Canvas.TopProperty, 50.0 + Math.Cos(offset + (posOffSet * step)) * 50);
        }

        private void CircularProgress_Unloaded(object sender, RoutedEventArgs e)
        {
            Stop();
        }

        private void CircularProgress_VisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                Start();
            }
            else
            {
                Stop();
            }
        }
    }
}
