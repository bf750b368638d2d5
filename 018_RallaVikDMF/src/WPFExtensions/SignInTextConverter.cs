/*
 * Shows the signed-in user's name for the server of a tree item, falling back to the first bound
 * value. The last bound value must be a TreeItemVM. When it is not, when no signed-in user is
 * found for its server, or when the lookup throws, the first value is returned unchanged.
 */
using RallaVik.DMF.WPFExtensions.Models;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs.ViewModel;
using System;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Data;

namespace RallaVik.DMF.WPFExtensions
{
    public class SignInTextConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
        {
            var result = values.FirstOrDefault();
            try
            {
                if (values.LastOrDefault() is TreeItemVM treeItem)
                {
                    var authUser = AuthenticatedUserViewModel.GetSignedInUser(treeItem.Server);
                    if (authUser is not null)
                    {
                        return authUser.Username;
                    }
                }

                return result;
            }
            catch
            {
                return result;
            }
        }

        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
        {
            // One-way only: converting back yields null.
            return null;
        }
    }
}
