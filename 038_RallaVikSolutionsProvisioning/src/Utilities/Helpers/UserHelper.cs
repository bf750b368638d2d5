/*
 * Splits a semicolon-separated user list into trimmed, non-empty entries; " a; ;b " gives two
 * entries, and null gives an empty array.
 */
using System;
using System.Linq;

namespace RallaVik.Solutions.Provisioning.Utilities.Helpers
{
    public static class UserHelper
    {
        public static string[] ConvertToUsers(string users)
        {
            return users?
                .Split(';')
                .Select(token => token.Trim())
                .Where(token => token.Length > 0)
                .ToArray() ?? new string[] { };
        }
    }
}
