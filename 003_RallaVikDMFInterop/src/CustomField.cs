using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceTypes;
using System;
using System.Runtime.InteropServices;
using System.Windows;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Provides a custom field for RallaVik.DMF classes.
    /// </summary>
	[ComVisible(false)]
	public class CustomField
	{
	    private DMFUtilities.ExternalCustomField field;

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomField class.
        /// </summary>
		public CustomField()
		{
			field = new DMFUtilities.ExternalCustomField();
		}


        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomField class,
        /// </summary>
        /// <param name="fieldType">The string representation of the SharePoint field type, 
        /// such as Text, Note, Choice.</param>
        /// <param name="templateName">The unique name of the template.</param>
        /// <param name="template">The DataTemplate to use.</param>
		public CustomField(string fieldType, string templateName, DataTemplate template) : this()
		{
		    // An empty field name marks the template as applying to every field of this type.
		    field.FieldType = fieldType;
		    field.FieldName = string.Empty;
		    field.DataTemplateName = templateName;
		    field.CustomDataTemplate = template;
		}


        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomField class,
        /// </summary>
        /// <param name="fieldName">The name of the field to replace. If an empty string, all fields
        /// of the type in FieldType will be replaced.</param>
        /// <param name="fieldType">The string representation of the SharePoint field type, 
        /// such as Text, Note, Choice.</param>
        /// <param name="templateName">The unique name of the template.</param>
        /// <param name="template">The DataTemplate to use.</param>
		public CustomField(string fieldName, string fieldType, string templateName, DataTemplate template) : this()
		{
            field.FieldType = fieldType;
            field.FieldName = fieldName;
            field.DataTemplateName = templateName;
            field.CustomDataTemplate = template;
		}

        /// <summary>
        /// Gets or sets the SharePoint field type to replace. Must be a string 
        /// representaton of a SharePoint field type, such as Text, Note, 
        /// Choice.
        /// </summary>
	    public string FieldType { get { return field.FieldType; } set { field.FieldType = value; } }

        /// <summary>
        /// Gets or sets the unique name of the DataTemplate.
        /// </summary>
        public string DataTemplateName { get { return field.DataTemplateName; } set { field.DataTemplateName = value; } }

        /// <summary>
        /// Gets or sets the custom DataTemplate to use.
        /// </summary>
        public DataTemplate CustomDataTemplate { get { return field.CustomDataTemplate; } set { field.CustomDataTemplate = value; } }
	}


    /// <summary>
    /// Provides argument for the Validating event of CustomFieldElementContext.
    /// </summary>
    [System.Serializable()]
    public class CustomFieldValidatingEventArgs : System.EventArgs
    {
        /// <summary>
        /// Gets or sets whether the value is valid.
        /// </summary>
        public bool IsValid { get; set; }

        /// <summary>
        /// Gets or sets the message to show the user when validation fails.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomFieldValidatingEventArgs class.
        /// </summary>
        public CustomFieldValidatingEventArgs() : base()
        {
            // The args start as valid, so a handler that does not set IsValid passes validation.
            IsValid = true;
        }
    }

    /// <summary>
    /// Provides a custom search field for RallaVik.DMF classes.
    /// </summary>
    [ComVisible(false)]
    public class CustomSearchField
    {
        private DMFUtilities.ExternalCustomSearchField field;

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomSearchField class.
        /// </summary>
        public CustomSearchField()
        {
            field = new DMFUtilities.ExternalCustomSearchField();
        }


        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.CustomSearchField class,
        /// </summary>
        /// <param name="fieldType">The string representation of the SharePoint field type, 
        /// such as Text, Note, Choice.</param>
        /// <param name="templateName">The unique name of the template.</param>
        /// <param name="template">The DataTemplate to use.</param>
        public CustomSearchField(string fieldType, string templateName, DataTemplate template) : this()
        {
            field.FieldType = fieldType;
            field.FieldName = string.Empty;
            field.DataTemplateName = templateName;
            field.CustomDataTemplate = template;
        }

        /// <summary>
        /// Gets or sets the SharePoint field type to replace. Must be a string 
        /// representaton of a SharePoint field type, such as Text, Note, 
        /// Choice.
        /// </summary>
        public string FieldType { get { return field.FieldType; } set { field.FieldType = value; } }

        /// <summary>
        /// Gets or sets the unique name of the DataTemplate.
        /// </summary>
        public string DataTemplateName { get { return field.DataTemplateName; } set { field.DataTemplateName = value; } }

        /// <summary>
        /// Gets or sets the custom DataTemplate to use.
        /// </summary>
        public DataTemplate CustomDataTemplate { get { return field.CustomDataTemplate; } set { field.CustomDataTemplate = value; } }
    }

    /// <summary>
    /// Defines the custom field element context.
    /// </summary>
    public class CustomSearchFieldElementContext
    {
        /// <summary>
        /// Holds the typed definition taken from the data context. Unlike ControlDefinition, it is
        /// not cleared when the context changes to another type.
        /// </summary>
        private SearchControlDefinition<string> _ContextControlDefinition;

        private FrameworkElement _Element;

        private RallaVik.DMF.WPFExtensions.Search.SearchMask _ContextSearchMask;

        private RallaVik.DMF.WPFExtensions.Search.SearchPanel _ContextSearchPanel;

        /// <summary>
        /// Occurs when the field value is is being submitted to SharePoint.
        /// </summary>
        public event EventHandler Submitted;

        /// <summary>
        /// Occurs when the field has been loaded.
        /// </summary>
        public event EventHandler Loaded;

        /// <summary>
        /// Gets or sets the RallaVik.Interop.Types.SearchControlDefinition.
        /// </summary>
        public Types.SearchControlDefinition ControlDefinition { get; set; }

        /// <summary>
        /// Gets the server location.
        /// </summary>
        public string ServerLocation
        {
            get
            {
                // Falls back to a lookup when Loaded has not cached the mask yet. If no
                // SearchPanel ancestor exists, this throws.
                if (_ContextSearchMask == null)
                       _ContextSearchMask = CustomFieldUtility.TryFindParent<RallaVik.DMF.WPFExtensions.Search.SearchPanel>(_Element).SelectedMask;

                return _ContextSearchMask.ServerLocation;
            }
        }

        /// <summary>
        /// Create a new instance of the RallaVik.DMF.Interop.CustomSearchFieldElementContext class.
        /// </summary>
        /// <param name="element">The associated FrameworkElement.</param>
        public CustomSearchFieldElementContext(FrameworkElement element)
        {
            _Element = element;
            _Element.DataContextChanged += ElementDataContextChanged;
            _Element.Loaded += ElementLoaded;
            _Element.Unloaded += ElementUnloaded;

            InitContext();
        }

        private void ElementDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            InitContext();
        }

        private void InitContext()
        {
            // The mask is reset so that it is looked up again for the new context. The previous
            // ControlDefinition is kept when the new context is not a SearchControlDefinition.
            _ContextSearchMask = null;

            if (_Element.DataContext != null && _Element.DataContext is SearchControlDefinition<string>)
            {
                _ContextControlDefinition = (SearchControlDefinition<string>)_Element.DataContext;
                ControlDefinition = ProxyObject.WrapObject<Types.SearchControlDefinition>(_ContextControlDefinition);
            }
        }

        private void ElementLoaded(object sender, RoutedEventArgs e)
        {
            // Only a SearchPanel ancestor sets the mask, and its searches raise Submitted until the
            // element is unloaded. Otherwise ServerLocation looks the mask up later.
            if (CustomFieldUtility.TryFindParent<RallaVik.DMF.WPFExtensions.Search.SearchPanel>(_Element) != null)
            {
                _ContextSearchPanel = CustomFieldUtility.TryFindParent<RallaVik.DMF.WPFExtensions.Search.SearchPanel>(_Element);
                _ContextSearchMask = _ContextSearchPanel.SelectedMask;
                _ContextSearchPanel.SearchPanel_Search -= ContextFieldValue_Submitted;
                _ContextSearchPanel.SearchPanel_Search += ContextFieldValue_Submitted;
            }

            if (Loaded != null) Loaded(this, EventArgs.Empty);
        }

        private void ElementUnloaded(object sender, RoutedEventArgs e)
        {
            if (_ContextSearchPanel != null)
                _ContextSearchPanel.SearchPanel_Search -= ContextFieldValue_Submitted;
        }

        private void ContextFieldValue_Submitted(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // The panel's Reset raises the same event without a mask to search with: nothing is submitted.
            if (Submitted != null && e.NewValue != null)
                Submitted(sender, e);
        }

    }
}
