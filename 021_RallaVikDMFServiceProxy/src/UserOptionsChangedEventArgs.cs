/*
 * Event data that exposes, read-only, the UserOptions value passed to its constructor.
 */
using RallaVik.DMF.ServiceTypes;
using System;

namespace RallaVik.DMF.ServiceProxy
{
    public class UserOptionsChangedEventArgs : EventArgs
    {
        public UserOptions UserOptions { get; }

        public UserOptionsChangedEventArgs(UserOptions userOptions)
        {
            UserOptions = userOptions;
        }
    }
}
