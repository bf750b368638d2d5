/*
 * Forwards folder item events from the Add-in Express items-events base to static handlers, so
 * code can hook them without holding an instance. Initialize creates the single instance, keeps it
 * in a static field and connects it to the given folder. Each Process override calls its handler
 * only when one is set.
 */
namespace RallaVik.DMF.OutlookShared
{
    using AddinExpress.MSO;

    using Microsoft.Office.Interop.Outlook;
    
    public class SentItemsEvents : ADXOutlookItemsEvents
    {
        #region Constructors

        public SentItemsEvents(ADXAddinModule module) : base(module)
        {
        }

        #endregion

        #region Public Events

        public static event ItemsEvents_ItemAddEventHandler ItemAdded;

        #endregion

        #region Public Properties

        /// <summary>
        /// ItemChanged and ItemRemoved are settable delegates, so assigning one replaces the
        /// earlier handler, whereas ItemAdded takes several subscribers.
        /// </summary>
        public static ItemsEvents_ItemChangeEventHandler ItemChanged { get; set; }

        public static ItemsEvents_ItemRemoveEventHandler ItemRemoved { get; set; }
        
        #endregion

        #region Public Methods and Operators

        public static void Initialize(ADXAddinModule adxAddinModule, MAPIFolder sentFolder)
        {
            s_instance = new SentItemsEvents(adxAddinModule);
            s_instance.ConnectTo(sentFolder, true, true);
        }

        public override void ProcessItemAdd(object item)
        {
            ItemAdded?.Invoke(item);
        }

        public override void ProcessItemChange(object item)
        {
            ItemChanged?.Invoke(item);
        }

        public override void ProcessItemRemove()
        {
            ItemRemoved?.Invoke();
        }

        #endregion

        #region Fields

        private static SentItemsEvents s_instance;

        #endregion

        public delegate void EmptyEventHandler();
    }
}
