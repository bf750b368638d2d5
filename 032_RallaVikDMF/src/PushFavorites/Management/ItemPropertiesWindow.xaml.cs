/*
 * Dialog window that hosts the item properties editor; the constructor only loads its XAML markup
 * through InitializeComponent.
 */
using System.Windows.Controls;
using RallaVik.DMF.WPFExtensions.Windows;
using RallaVik.DMF.Extensibility.PushFavorites;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.PushFavorites.Management.Model;
using RallaVik.DMF.WPFExtensions;


namespace RallaVik.DMF.PushFavorites.Management
{
    public partial class ItemPropertiesWindow : ChildWindow
    {
        public ItemPropertiesWindow()
        {
            InitializeComponent();
        }
    }
}
