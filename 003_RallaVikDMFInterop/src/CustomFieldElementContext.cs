using System;
using System.Collections.Generic;
using System.Windows;

using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.WPFExtensions;

using RallaVik.SharePoint.Types;

using RallaVik.DMF.Interop.Types;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Defines the custom field element context.
    /// </summary>
    public partial class CustomFieldElementContext
    {
        private FrameworkElement _Element;

        private PropertyDiscovery _ContextPropertyDiscovery;

        private RallaVik.SharePoint.Types.FieldValue _ContextFieldValue;

        /// <summary>
        /// Occurs when the field value is being validated.
        /// </summary>
        public event EventHandler<CustomFieldValidatingEventArgs> Validating;

        /// <summary>
        /// Occurs when the field value is is being submitted to SharePoint.
        /// </summary>
        public event EventHandler Submitted;

        /// <summary>
        /// Occurs when the field has been loaded.
        /// </summary>
        public event EventHandler Loaded;

        /// <summary>
        /// Gets the associated Field object.
        /// </summary>
        public Types.Field Field { get; private set; }

        /// <summary>
        /// Gets the associated List object.
        /// </summary>
        public Types.miveRenList List { get; private set; }

        /// <summary>
        /// Gets the associated ListItem object.
        /// </summary>
        public Types.miveRenListItem ListItem { get; private set; }

        /// <summary>
        /// Create a new instance of the RallaVik.DMF.Interop.CustomFieldElementContext class.
        /// </summary>
        /// <param name="element">The associated FrameworkElement.</param>
        public CustomFieldElementContext(FrameworkElement element)
        {
            _Element = element;
            _Element.DataContextChanged += ElementDataContextChanged;
            _Element.Loaded += ElementLoaded;

            InitContext();
        }

        private void ElementDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            InitContext();
        }

        /// <summary>
        /// Runs on construction and on every data context change. The previous state is cleared
        /// first so that stale Field, List and ListItem values never outlive their data context.
        /// </summary>
        private void InitContext()
        {
            // Both handlers are removed from the previous value here, and are added again on each
            // context that is a FieldValue.
            if (_ContextFieldValue != null)
            {
                _ContextFieldValue.Submitted -= ContextFieldValue_Submitted;
                _ContextFieldValue.Validating -= ContextFieldValue_Validating;
            }

            _ContextFieldValue = null;
            _ContextPropertyDiscovery = null;
            Field = null;
            List = null;
            ListItem = null;

            // Any data context that is not a FieldValue leaves the context empty, and the
            // accessors below then return null or do nothing.
            if (_Element.DataContext != null && _Element.DataContext is RallaVik.SharePoint.Types.FieldValue)
            {
                _ContextFieldValue = (RallaVik.SharePoint.Types.FieldValue)_Element.DataContext;
                _ContextFieldValue.Submitted += ContextFieldValue_Submitted;
                _ContextFieldValue.Validating += ContextFieldValue_Validating;
                Field = ProxyObject.WrapObject<Types.Field>(_ContextFieldValue.Field);
                List = ProxyObject.WrapObject<Types.miveRenList>(_ContextFieldValue.List);
                ListItem = ProxyObject.WrapObject<Types.miveRenListItem>(_ContextFieldValue.ListItem);
            }
        }

        private void ElementLoaded(object sender, RoutedEventArgs e)
        {
            // The PropertyDiscovery is looked up only on Loaded, because the visual parent chain
            // is not available before that. Until then FileName and FieldValues return null.
            _ContextPropertyDiscovery = CustomFieldUtility.TryFindParent<PropertyDiscovery>(_Element);

            if (Loaded != null)
                Loaded(this, EventArgs.Empty);
        }

        private void ContextFieldValue_Submitted(object sender, EventArgs e)
        {
            if (Submitted != null)
                Submitted(sender, e);
        }

        /// <summary>
        /// The handler's result is copied back only when someone subscribes. Otherwise the incoming
        /// args are left untouched. A fresh args object starts as valid.
        /// </summary>
        private void ContextFieldValue_Validating(object sender, IFieldValueValidatingEventArgs e)
        {
            if (Validating != null)
            {
                CustomFieldValidatingEventArgs args = new CustomFieldValidatingEventArgs();

                Validating(sender, args);

                e.IsValid = args.IsValid;
                e.Message = args.Message;
            }
        }

        /// <summary>
        /// Gets the name of the file the field value is located in.
        /// </summary>
        public string FileName
        {
            get { if (_ContextPropertyDiscovery == null) return null; return _ContextPropertyDiscovery.FileName; }
        }

        /// <summary>
        /// Gets all the RallaVik.Interop.Types.FieldValue objects in the file.
        /// </summary>
        public IEnumerable<Types.FieldValue> FieldValues
        {
            // Returns a read-only list of wrappers, built anew on every read.
            get { if (_ContextPropertyDiscovery == null) return null; return _ContextPropertyDiscovery.FieldValues.ConvertAll(x => ProxyObject.WrapObject<Types.FieldValue>(x)).AsReadOnly(); }
        }

        /// <summary>
        /// Initializes the field value.
        /// </summary>
        public void InitFieldValue()
        {
            if (_ContextFieldValue != null)
                _ContextFieldValue.InitValue();
        }

        /// <summary>
        /// Applies the SharePoint document library field default value.
        /// </summary>
        public void ApplyFieldDefaultValue()
        {
            if (_ContextFieldValue != null)
                _ContextFieldValue.ApplyLibraryDefault();
        }

        /// <summary>
        /// Gets the value of the field.
        /// </summary>
        /// <returns>The field value as text.</returns>
        public string GetFieldValueAsText()
        {
            if (_ContextFieldValue == null)
                return null;

            if (_ContextFieldValue.Field.BaseType == "User" || _ContextFieldValue.Field.BaseType == "UserMulti")
            {
                List<string> users = new List<string>();

                foreach (RallaVik.SharePoint.Types.miveRenPersonOrGroup person in _ContextFieldValue.SelectedPeople)
                {
                    if (person.IsGroup)
                        users.Add(string.Format("{0};#{1}", person.Id.ToString(), person.DisplayName));
                    else
                        users.Add(string.Format("{0};#{1}", person.Id.ToString(), person.LoginName));
                }

                return string.Join(";#", users.ToArray());
            }
            else
                return _ContextFieldValue.DisplayValue;

        }
    }
}
