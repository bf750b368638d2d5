/*
 * Splits a semicolon-separated user string into trimmed, non-empty entries, and null gives an
 * empty array. For example, " a; ;b " gives a and b.
 */
using System;
using System.Linq;

namespace RallaVik.Solutions.Provisioning.Shared.Helpers { 
    public static class UserHelper { 
        public static string[] ConvertToUsers(string users) {
            return users is null ? Array.Empty<string>() : users.Split(';').Select(token => token.Trim()).Where(token => token.Length > 0).ToArray();
        }
    }
}
