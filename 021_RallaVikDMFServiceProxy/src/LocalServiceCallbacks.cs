using System;
using System.Collections.Generic;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// This class stores callbacks to the WinForms DMF service process.
    /// </summary>
    /// <remarks>
    /// Moved to ServiceProxy to avoid dependency issue caused when inheriting RallaVik.DMF.DMFService in DMFService.dll
    /// </remarks>
    public static class LocalServiceCallbacks
    {
        /// <summary>
        /// Once set, it stays true for the rest of the process; nothing here resets it.
        /// </summary>
        public static bool IsLocalServiceProcess { get; private set; }

        public static Func<List<Server>> GetServersCallback { get; private set; }
        
        public static Func<UserOptions> GetUserOptionsCallback { get; private set; }

        public static Func<string, ServerBuildType> GetServerBuildTypeCallback { get; private set; }

        /// <summary>
        /// Sets the flag before validating, so a null argument throws after IsLocalServiceProcess
        /// is already true and with earlier callbacks assigned.
        /// </summary>
        public static void SetIsLocalServiceProcess(
            Func<UserOptions> getUserOptionsCallback,
            Func<List<Server>> getServersCallback,
            Func<string, ServerBuildType> getServerBuildTypeCallback)
        {
            IsLocalServiceProcess = true;
            GetServersCallback = getServersCallback ?? throw new System.ArgumentNullException(nameof(getServersCallback));
            GetUserOptionsCallback = getUserOptionsCallback ?? throw new System.ArgumentNullException(nameof(getUserOptionsCallback));
            GetServerBuildTypeCallback = getServerBuildTypeCallback ?? throw new System.ArgumentNullException(nameof(getServerBuildTypeCallback));
        }
    }
}
