using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Shapes;

namespace RallaVik.DMF.WPFExtensions.Controls
{
    /// <summary>
    /// A busy indicator: a three-quarter ring in the Foreground colour that turns while it is shown.
    /// </summary>
    public class Spinner : UserControl
    {
        public Spinner()
        {
            Width = Height = 32;
            var rotation = new RotateTransform();
            var ring = new Ellipse
            {
                StrokeThickness = 3,
                StrokeDashArray = new DoubleCollection { 22, 8 },
                RenderTransformOrigin = new Point(0.5, 0.5),
                RenderTransform = rotation,
            };
            ring.SetBinding(Shape.StrokeProperty, new Binding(nameof(Foreground)) { Source = this });
            Content = ring;

            var turn = new DoubleAnimation(0, 360, TimeSpan.FromSeconds(1)) { RepeatBehavior = RepeatBehavior.Forever };
            IsVisibleChanged += (s, e) =>
                rotation.BeginAnimation(RotateTransform.AngleProperty, IsVisible ? turn : null);
        }
    }
}
