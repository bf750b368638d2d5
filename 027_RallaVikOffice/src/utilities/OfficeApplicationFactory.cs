using System;

namespace rallavik.office.utilities
{
    public static class OfficeApplicationFactory
    {
        #region Fields

        /// <summary>
        /// The object.
        /// </summary>
        private static OfficeApplication _Instance = null;

        private static readonly object _Lock = new object();

        #endregion //Fields

        #region Methods

        /// <summary>
        /// The get instance.
        /// </summary>
        /// <param name="newMethod">
        /// The new method.
        /// </param>
        /// <returns>
        /// The <see cref="OfficeApplication"/>.
        /// </returns>
        public static OfficeApplication GetInstance(Func<OfficeApplication> newMethod)
        {
            // The lock ensures concurrent first calls create only one instance.
            lock (_Lock)
            {
                if (_Instance == null)
                {
                    // If newMethod throws or returns null, the next call tries again. Once an
                    // instance exists, later callers' newMethod is ignored.
                    _Instance = newMethod();
                }

                return _Instance;
            }
        }

        #endregion //Methods
    }
}
