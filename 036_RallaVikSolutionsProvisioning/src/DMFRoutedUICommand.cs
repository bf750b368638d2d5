using System;
using System.Runtime.Caching;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Threading;
using RallaVik.DMF.Interop;
using RallaVik.DMF.Interop.Cache;

namespace RallaVik.DMF.Extensions.Commands
{
    /// <summary>
    /// A routed command whose CanExecute answer is slow to get: it answers from a cache at once
    /// (the last known answer, false at first) and works the answer out in the background.
    /// </summary>
    public abstract class DMFRoutedUICommand : RoutedUICommand
    {
        protected abstract DMFCache CanExecuteCache { get; }

        private readonly Dispatcher _dispatcher = Dispatcher.CurrentDispatcher;

        protected DMFRoutedUICommand(string text, string name, Type ownerType) : base(text, name, ownerType)
        {
        }

        public bool CanExecuteWithCache(string cacheKey, Func<bool> canExecuteFunc, CacheItemPolicy cachePolicy = null)
        {
            if (CanExecuteCache.TryGetValue(cacheKey, out bool canExecute))
                return canExecute;

            string lastKnownKey = cacheKey + "|lastknown";
            bool lastKnown = CanExecuteCache.Get<bool>(lastKnownKey);
            // Stands in until the check below ends, so only one check runs per key.
            CanExecuteCache.Set(cacheKey, lastKnown, ObjectCache.InfiniteAbsoluteExpiration);
            Task.Run(() =>
            {
                try
                {
                    bool result = canExecuteFunc();
                    CanExecuteCache.Set(cacheKey, result, cachePolicy ?? new CacheItemPolicy { SlidingExpiration = TimeSpan.FromSeconds(30) });
                    CanExecuteCache.Set(lastKnownKey, result, ObjectCache.InfiniteAbsoluteExpiration);
                    _dispatcher.BeginInvoke(new Action(CommandManager.InvalidateRequerySuggested));
                }
                catch (Exception e)
                {
                    CanExecuteCache.Remove(cacheKey);
                    CanExecuteCache.Remove(lastKnownKey);
                    Logging.LogError(e);
                }
            });
            return lastKnown;
        }
    }
}
