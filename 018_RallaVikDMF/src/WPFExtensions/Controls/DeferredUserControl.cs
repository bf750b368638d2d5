namespace RallaVik.DMF.WPFExtensions.Controls
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// This class defers the loading of the UserControl until it becomes visible.
    /// </summary>
    /// <typeparam name="T">The typefof usercontrol to defer loading.</typeparam>
    public abstract class DeferredUserControl<T> : ContentControl
        where T : UserControl, new()
    {
        public DeferredUserControl()
        {
            this.IsVisibleChanged += this.DeferredUserControl_IsVisibleChanged;
        }

        /// <summary>
        /// The content is created once, on the first change to visible, and then the handler
        /// unsubscribes. Content set beforehand skips creation, and later visibility changes do
        /// nothing.
        /// </summary>
        private void DeferredUserControl_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.HasContent)
            {
                return;
            }

            // On the first non-hidden
            if (!(bool)e.NewValue)
            {
                return;
            }

            this.IsVisibleChanged -= this.DeferredUserControl_IsVisibleChanged;
            this.AddChild(new T());
        }
    }
}
