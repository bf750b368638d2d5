/*
 * Carries a cache item policy that event handlers may read or replace.
 */
using System;
using System.Runtime.Caching;

namespace RallaVik.DMF.Interop.Cache
{
    public class CacheItemPolicyEventArgs : EventArgs
    {
        public CacheItemPolicy Policy { get; set; }
    }
}
