/*
 * Declares the handler signature for routed events that carry InformationPanelRoutedEventArgs.
 */
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Utilities;
using System.Windows;


namespace RallaVik.DMF.WPFExtensions.Events
{
    public delegate void InformationPanelRoutedEventHandler(object sender, InformationPanelRoutedEventArgs e);
}
