using RallaVik.DMF.Interop.Cache;
using System;
using System.Runtime.Caching;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Windows.Threading;

namespace RallaVik.DMF.CommandExtensions.Internal
{
    /// <summary>
    /// Base class for commands whose CanExecute check is slow. It answers at once from a cache and
    /// recomputes in the background.
    /// </summary>
    public abstract class DMFRoutedUICommand:  RoutedUICommand
    {
        protected abstract DMFCache CanExecuteCache { get; }

        /// <summary>
        /// Captured on the constructing thread, which is expected to be the UI thread, so the
        /// requery later runs there.
        /// </summary>
        protected Dispatcher Dispatcher { get; } = Dispatcher.CurrentDispatcher;

        protected DMFRoutedUICommand()
        {
        }
        
        protected DMFRoutedUICommand(string text, string name, Type ownerType) : base(text, name, ownerType)
        {
        }

        protected DMFRoutedUICommand(string text, string name, Type ownerType,
            InputGestureCollection inputGestures) : base(text, name, ownerType, inputGestures)
        {
        }

        public bool CanExecuteWithCache(string cacheKey, Func<bool> canExecuteFunc,
            CacheItemPolicy cachePolicy = null)
        {
            // A cache hit, whether fresh or a placeholder, returns at once without starting
            // another background check.
            if (CanExecuteCache.TryGetValue(cacheKey, out bool canExecute))
                return canExecute;

            //The command can't execute yet, so we run the check in code to get an updated value, but we return
            //the latest canExecute value we know about in the meantime
            var lastKnownValue = CanExecuteCache.Get<bool>(BuildLastKnownCacheKey(cacheKey));

            // The placeholder never expires, which stops repeated CanExecute calls from starting
            // duplicate background checks until the real result replaces it. On first use no
            // last-known value exists, so false is returned.
            CanExecuteCache.Set(cacheKey, lastKnownValue, ObjectCache.InfiniteAbsoluteExpiration);
            SetCanExecuteCacheAsync(cacheKey, canExecuteFunc, cachePolicy);

            return lastKnownValue;
        }
        
        private void SetCanExecuteCacheAsync(string cacheKey, Func<bool> canExecuteFunc,
            CacheItemPolicy cachePolicy = null)
        {
            Task.Run(() =>
            {
                try
                {
                    var result = canExecuteFunc.Invoke();

                    // Example: with the default policy, a true result is served from the cache
                    // until 30 seconds pass without it being read. After that the next call
                    // recomputes.
                    CanExecuteCache.Set(cacheKey, result, cachePolicy ?? new CacheItemPolicy
                    {
                        //Force a command CanExecute refresh again in 30 seconds
                        //This is mostly a fail safe for when the DMF window doesn't have focus and we don't get notified of changes
                        //like selection changed....
                        SlidingExpiration = TimeSpan.FromSeconds(30)
                    });

                    //Track the last known value so we keep that as our instant response until we can check the commands value again with a longer operation
                    //Such as a web service call
                    CanExecuteCache.Set(BuildLastKnownCacheKey(cacheKey), result, ObjectCache.InfiniteAbsoluteExpiration);

                    // Asks WPF to call CanExecute again so the new cached value shows up in the
                    // UI. It must be marshalled because this runs on a pool thread.
                    Dispatcher.BeginInvoke(new Action(CommandManager.InvalidateRequerySuggested));
                }
                catch (Exception e)
                {
                    // Removing both keys means the next call starts a fresh check from false
                    // instead of leaving a never-expiring placeholder behind.
                    CanExecuteCache.Remove(cacheKey);
                    CanExecuteCache.Remove(BuildLastKnownCacheKey(cacheKey));
                    Interop.Logging.LogError(e);
                }
            });
        }

        private static string BuildLastKnownCacheKey(string cacheKey)
        {
            // Example: the key "merge" stores its fallback under "merge|lastknown".
            return $"{cacheKey}|lastknown";
        }


    }
}
