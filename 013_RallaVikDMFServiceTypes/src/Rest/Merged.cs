/*
 * Data types for reading SharePoint REST JSON with Json.NET. Each collection type derives from
 * Results<T> and carries ResultsConverter, which accepts a bare JSON array or an object holding
 * the list, then copies the list, __next and __metadata into the concrete collection type.
 * ListItem stores raw field values in a dictionary and converts them on each read, including
 * nested JObject or JArray values. PropertyValue<T> exposes the first entry of a small key/value
 * response. RenderListDataResults parses its string payload into ListData whenever that string is
 * set.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Microsoft.SharePoint.Client;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// The converter attribute lets this collection deserialize from either a JSON array or an
    /// object carrying "results" or "value".
    /// </summary>
    [JsonConverter(typeof(ResultsConverter<ContentTypeOrder, ContentTypeOrderValue>))]
    public class ContentTypeOrder : Results<ContentTypeOrderValue>
    {
    }

    public class ContentTypeOrderValue
    {
        public string StringValue{ get; set; }
    }

    [JsonConverter( typeof( ResultsConverter<HubSites, HubSite> ) )]
    public class HubSites : Results<HubSite>
    {
    }

    /// <summary>
    /// Reads only the two ids of each hub site, so a response with more fields still binds because
    /// unknown JSON members are skipped.
    /// </summary>
    [JsonConverter(typeof(ResultsConverter<HubSiteIds, HubSiteIdInfo>))]
    public class HubSiteIds : Results<HubSiteIdInfo>
    {
    }

    public class HubSiteIdInfo
    {
        public Guid ID { get; set; }
        public Guid ParentHubSiteId { get; set; }
    }

    /// <summary>
    /// Inherits ID and ParentHubSiteId, so a full hub site record can be used anywhere only the id
    /// pair is needed.
    /// </summary>
    public class HubSite : HubSiteIdInfo
    {
        public string Description { get; set; }
        public bool EnablePermissionsSync { get; set; }
        public bool HideNameInNavigation { get; set; }
        /// <summary>
        /// Typed as object so any JSON shape for this field binds without a conversion error.
        /// </summary>
        public object LogoUrl { get; set; }
        public bool RequiresJoinApproval { get; set; }
        public Guid SiteDesignId { get; set; }
        public string SiteId { get; set; }
        public string SiteUrl { get; set; }
        public object Targets { get; set; }
        public Guid TenantInstanceId { get; set; }
        public string Title { get; set; }
    }

    [JsonConverter(typeof(ResultsConverter<ListItems, ListItem>))]
    public class ListItems : Results<ListItem>
    {
    }

    /// <summary>
    /// Fixed-shape item with real properties; unlike ListItem, Id and ID here are two separate
    /// values that are not kept in step.
    /// </summary>
    public class ListItemRootObject : RestObject, IListItem
    {
        public Int32 Id { get; set; }
        public Int32 ID { get; set; }
        public Guid UniqueId { get; set; }
        public String ContentTypeId { get; set; }
        public File File { get; set; }
        public Folder Folder { get; set; }
        public FSObjType FSObjType { get; set; }
        public List ParentList { get; set; }
        public EffectiveBasePermissions EffectiveBasePermissions { get; set; }
        public IDictionary<String, String> FieldValuesAsText { get; set; }
    }

    /// <summary>
    /// Field values live in _p. Because the class implements IDictionary&lt;String, Object&gt;,
    /// Json.NET treats it as a dictionary, so each JSON property becomes an entry and nested
    /// objects stay as JObject or JArray until a typed accessor below converts them.
    /// </summary>
    [Serializable]
    public class ListItem : RestObject, IListItem, IDictionary<String, Object>
    {
        public Int32 Id
        {
            // Looks up "Id" first, then "ID"; a stored string such as "12" converts to 12. Returns
            // -1 when neither key holds a non-null value.
            get
            {
                object value;
                if( this.TryGetValue( "Id", out value ))
                {
                    return Convert.ToInt32( value );
                }
                else if ( this.TryGetValue( "ID", out value ) )
                {
                    return Convert.ToInt32( value );
                }
                return -1;
            }
            set
            {
                // Both spellings are written so either lookup in the getter sees the same number.
                this[ "Id" ] = value;
                this[ "ID" ] = value;
            }
        }

        public String ContentTypeId
        {
            get
            {
                // Gives an empty string when the key is missing or holds null.
                return this.GetStringPropertyValue( "ContentTypeId" );
            }
            set
            {
                // A null is stored as an empty string, so the entry exists even when cleared.
                this[ "ContentTypeId" ] = value ?? String.Empty;
            }
        }
        /// <summary>
        /// Alias of Id; both read and write the same two dictionary keys.
        /// </summary>
        public Int32 ID { get => Id; set => Id = value; }

        public FSObjType FSObjType
        { 
            // Accepts a numeric string such as "1", which becomes (FSObjType)1, or a boxed Int32.
            // Any other stored type, or a string that does not parse, gives FSObjType.Unknown.
            get
            {
                object _value;
                if ( this.TryGetValue( "FSObjType", out _value ) )
                {
                    int value = 0;
                    if ( _value is string str)
                    {
                        if ( int.TryParse( str, out value ) )
                        {
                            return ( FSObjType )value;
                        }
                    }
                    else if( _value is Int32 int32 )
                    {
                        return ( FSObjType )int32;
                    }
                }
                return FSObjType.Unknown;
            }
            set
            {
                this[ "FSObjType" ] = value;
            }
        }

        public Guid UniqueId
        {
            get
            {
                // Reads the entry through its string form, so a stored Guid or GUID string both
                // parse; a missing or malformed value gives Guid.Empty.
                if ( !Guid.TryParse( this.GetStringPropertyValue( "UniqueId" ), out Guid value ) )
                {
                    return Guid.Empty;
                }
                return value;
            }
            set
            {
                this[ "UniqueId" ] = value;
            }
        }

        /// <summary>
        /// Wraps TryGetStringPropertyValue for callers that only want text, returning an empty
        /// string on every failure path.
        /// </summary>
        public String GetStringPropertyValue( String key )
        {
            if ( this.TryGetStringPropertyValue( key, out String value ) )
            {
                return value;
            }
            return String.Empty;
        }

        /// <summary>
        /// Returns false for a missing key or a stored null, since TryGetValue reports both as
        /// absent. A ToString that throws is caught and also gives false with an empty string.
        /// </summary>
        public Boolean TryGetStringPropertyValue( String key, out String value )
        {
            Object _value;
            if ( !this.TryGetValue( key, out _value ) )
            {
                value = String.Empty;
                return false;
            }
            try
            {
                value = Convert.ToString( _value );
                return true;
            }
            catch
            {
                value = String.Empty;
                return false;
            }
        }

        /// <summary>
        /// Same lookup as TryGetStringPropertyValue, but whitespace-only text returns false; the
        /// out value still holds the converted text, so "  " comes back as "  " with false.
        /// </summary>
        public Boolean TryGetNonEmptyStringPropertyValue( String key, out String value )
        {
            Object _value;
            if ( !this.TryGetValue( key, out _value ) )
            {
                value = String.Empty;
                return false;
            }
            try
            {
                value = Convert.ToString( _value );
                return !String.IsNullOrWhiteSpace( value );
            }
            catch
            {
                value = String.Empty;
                return false;
            }
        }

        /// <summary>
        /// Goes through the generic TryGetValue, so a JObject entry is converted to T; any failure
        /// gives default(T), which is null for the reference types used below.
        /// </summary>
        private T GetRootItemProperty<T>( String key ) 
        {
            if ( !this.TryGetValue( key, out T file ) )
            {
                return default;
            }
            return file;
        }

        /// <summary>
        /// Uses the indexer, so a null or whitespace key is silently ignored.
        /// </summary>
        private void SetRootItemProperty<T>( String key, T value )
        {
            this[ key ] = value;
        }

        /// <summary>
        /// When the item came from JSON the entry is a JObject, and each read converts it again
        /// into a new File; changes to the returned object are not stored back unless the setter is
        /// called.
        /// </summary>
        public File File 
        { 
            get => this.GetRootItemProperty<File>( nameof(File) ) ; 
            set => this.SetRootItemProperty<File>( nameof( File ), value); 
        }

        public Folder Folder 
        { 
            get => this.GetRootItemProperty<Folder>( nameof( Folder ) ); 
            set => this.SetRootItemProperty<Folder>( nameof( Folder ), value); 
        }

        public List ParentList 
        { 
            get => this.GetRootItemProperty<List>( nameof( ParentList ) ); 
            set => this.SetRootItemProperty<List>( nameof( ParentList ), value); 
        }

        /// <summary>
        /// Backing store for every property of the item; the default string comparer is
        /// case-sensitive, which is why "Id" and "ID" are separate entries.
        /// </summary>
        private Dictionary<String, Object> _p = new Dictionary<String, Object>();

        public ICollection<String> Keys => _p.Keys;
        public ICollection<Object> Values => _p.Values;
        public Int32 Count => _p.Count;
        public Boolean IsReadOnly => false;
        /// <summary>
        /// Unlike Dictionary, reading a missing key returns null instead of throwing.
        /// </summary>
        public Object this[String key] 
        {
            get
            {
                this.TryGetValue( key, out var value );
                return value;
            }
            set
            {
                // Null or whitespace keys are dropped without error rather than stored.
                if ( String.IsNullOrWhiteSpace( key ) )
                {
                    return;
                }
                // Checking first means an existing key is overwritten and Add never meets a
                // duplicate here.
                if ( this.ContainsKey( key ) )
                {
                    this._p[ key ] = value;
                }
                else
                {
                    this.Add( key, value );
                }
            } 
        }

        public Boolean ContainsKey(String key)
        {
            return this._p.ContainsKey( key );
        }

        /// <summary>
        /// Direct Dictionary.Add, so a duplicate key throws and the whitespace-key filter of the
        /// indexer is not applied.
        /// </summary>
        public void Add(String key, Object value)
        {
            this._p.Add( key, value );
        }

        public Boolean Remove(String key)
        {
            return this._p.Remove( key );
        }

        /// <summary>
        /// A key present with a null value reports false, the same as a missing key, so every typed
        /// reader treats stored nulls as absent.
        /// </summary>
        public Boolean TryGetValue(String key, out Object value)
        {
            if( String.IsNullOrWhiteSpace( key ) )
            {
                value = null;
                return false;
            }
            if( !this.ContainsKey( key ) )
            {
                value = null;
                return false;
            }
            var _value = this._p[ key ];
            if( _value != null )
            {
                value = _value;
                return true;
            }
            value = null;
            return false;
        }

        /// <summary>
        /// Converts the stored value to T. A JObject is bound through a serializer that ignores
        /// members T lacks. A JArray is read as a list and its first element returned, or
        /// default(T) if the array is empty. Anything else is cast directly; a mismatched cast
        /// throws, which the catch turns into false with default(T).
        /// </summary>
        public Boolean TryGetValue<T>(String key, out T value)
        {
            try
            {
                if( !TryGetValue( key, out Object _value ) )
                {
                    value = default;
                    return false;
                }
                var serializer = new JsonSerializer()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                if ( _value is JObject jOb )
                {
                    value = jOb.ToObject<T>( serializer );
                    return true;
                }
                else if( _value is JArray jArray )
                {
                    var res = jArray.ToObject<IList<T>>( serializer );
                    if( res != null )
                    {
                        value = res.FirstOrDefault();
                        return true;
                    }
                }
                value = (T)_value;
                return true;
            }
            catch
            {
                value = default;
                return false;
            }
        }

        /// <summary>
        /// The out list starts empty, so a false result still hands back a non-null list from the
        /// early exits.
        /// </summary>
        public Boolean TryGetCollectionValues<T>(String key, out IList<T> value)
        {
            value = new List<T>();
            try
            {
                if( !TryGetValue( key, out Object _value ) )
                {
                    return false;
                }
                var serializer = new JsonSerializer()
                {
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };

                if ( _value is JObject jOb )
                {
                    // An object holding "results" is the wrapped list form and is read through
                    // Results<T>; any other object is taken as one element.
                    if( jOb.TryGetValue( "results", out var jRes ) )
                    {
                        // Results<T> maps both "results" and "value" onto the same list, so either
                        // name fills it.
                        var res = jOb.ToObject<Results<T>>( serializer );
                        value = res?.results;
                    }
                    else
                    {
                        value.Add( jOb.ToObject<T>( serializer ) );
                    }
                    return true;
                }
                else if ( _value is JArray jArray )
                {
                    // A bare array becomes the whole list.
                    value = jArray.ToObject<IList<T>>( serializer );
                    return true;
                }
                // A stored scalar, such as a plain string, is not treated as a collection.
                return false;
            }
            catch
            {
                return false;
            }
        }

        public void Add(KeyValuePair<String, Object> item)
        {
            ( ( ICollection<KeyValuePair<String, Object>> )this._p ).Add( item );
        }

        public void Clear()
        {
            this._p.Clear();
        }

        public Boolean Contains(KeyValuePair<String, Object> item)
        {
            return this._p.Contains( item );
        }

        public void CopyTo(KeyValuePair<String, Object>[] array, Int32 arrayIndex)
        {
            ( ( ICollection<KeyValuePair<String, Object>> )this._p ).CopyTo( array, arrayIndex ); ;
        }

        public Boolean Remove(KeyValuePair<String, Object> item)
        {
            return ( ( ICollection<KeyValuePair<String, Object>> )this._p ).Remove( item );
        }

        public IEnumerator<KeyValuePair<String, Object>> GetEnumerator()
        {
            return this._p.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this._p.GetEnumerator();
        }
    }

    [JsonConverter(typeof(ResultsConverter<Lists, List>))]
    public class Lists : Results<List>
    {
    }

    /// <summary>
    /// Plain mapping of a list record; nested objects bind through their own types and converters.
    /// </summary>
    public class List : RestObject
    {
        public Int32 BaseTemplate { get; set; }
        public Int32 BaseType { get; set; }
        public ContentTypes ContentTypes { get; set; }
        public Changetoken CurrentChangeToken { get; set; }
        public View DefaultView { get; set; }
        public String DefaultViewUrl { get; set; }
        public String Description { get; set; }
        public EffectiveBasePermissions EffectiveBasePermissions { get; set; }
        public Boolean EnableFolderCreation { get; set; }
        public Boolean EnableMinorVersions { get; set; }
        public Boolean EnableModeration { get; set; }
        public Boolean EnableVersioning { get; set; }
        public Fields Fields { get; set; }
        public Boolean ForceCheckout { get; set; }
        public Boolean Hidden { get; set; }
        public Guid Id { get; set; }
        /// <summary>
        /// Stays -1 when the response has no ItemCount, which tells it apart from a real count of
        /// 0.
        /// </summary>
        public Int32 ItemCount { get; set; } = -1;
        public String ListItemEntityTypeFullName { get; set; }
        public Web ParentWeb { get; set; }
        public Folder RootFolder { get; set; }
        public String SchemaXml { get; set; }
        public String Title { get; set; }
        public Views Views { get; set; }
    }

    /// <summary>
    /// Holds a JSON string that is parsed again as soon as it is assigned.
    /// </summary>
    public class RenderListDataResults
    {
        private String renderListData;

        public String RenderListData {
            get => renderListData;
            set
            {
                renderListData = value;

                // An empty or whitespace payload leaves any earlier ListData in place. Invalid
                // JSON makes JsonConvert throw from inside this setter.
                if ( !String.IsNullOrWhiteSpace( renderListData ) )
                {
                    ListData = JsonConvert.DeserializeObject<Rldas.ListData>( renderListData );
                }
            }
        }

        /// <summary>
        /// Alias so a response carrying the payload under "value" goes through the same parsing
        /// setter.
        /// </summary>
        public String value {
            get => RenderListData;
            set => RenderListData = value;
        }
        public Rldas.ListData ListData { get; set; }
    }

    [JsonConverter(typeof(ResultsConverter<Fields, Field>))]
    public class Fields : Results<Field>
    {
    }

    /// <summary>
    /// Plain mapping of a field definition record.
    /// </summary>
    public class Field : RestObject
    {
        public Int32 CurrencyLocaleId { get; set; }
        public Int32 DisplayFormat { get; set; }
        public Boolean Hidden { get; set; }
        public Guid Id { get; set; }
        public Boolean Indexed { get; set; }
        public String InternalName { get; set; }
        public Boolean IsPathRendered { get; set; }
        public Int32 LCID { get; set; }
        public Boolean ReadOnlyField { get; set; }
        public String SchemaXml { get; set; }
        public Boolean Sealed { get; set; }
        public Boolean ShowAsPercentage { get; set; }
        public String StaticName { get; set; }
        public String Title { get; set; }
        public String TypeAsString { get; set; }
        public CalculatedFieldOutputType OutputType { get; set; }
    }

    /// <summary>
    /// A list of plain strings, read with the same array-or-object rules as the other collections.
    /// </summary>
    [JsonConverter(typeof(ResultsConverter<Choices, String>))]
    public class Choices : Results<String>
    {
    }

    [JsonConverter( typeof( ResultsConverter<Followers, PersonProperties> ) )]
    public class Followers : Results<PersonProperties>
    {
    }

    public class PersonProperties : RestObject
    {
        public String DisplayName { get; set; }
        /// <summary>
        /// Results&lt;T&gt; itself carries no converter attribute, so this binds by property names
        /// from an object holding "results" or "value".
        /// </summary>
        public Results<String> Peers { get; set; }
        public String PersonalUrl { get; set; }
        public UserProfileProperties UserProfileProperties { get; set; }
    }

    /// <summary>
    /// The elements are KeyValue entries, not UserProfileProperty objects.
    /// </summary>
    [JsonConverter(typeof(ResultsConverter<UserProfileProperties, KeyValue>))]
    public class UserProfileProperties : Results<KeyValue>
    {
    }

    /// <summary>
    /// Same three fields as KeyValue plus the __metadata block from RestObject.
    /// </summary>
    public class UserProfileProperty : RestObject
    {
        public String Key { get; set; }
        public String Value { get; set; }
        public String ValueType { get; set; }
    }

    /// <summary>
    /// Json.NET fills this as a dictionary, so a payload such as {"Title":"A"} stores one entry
    /// whatever its key name, and value then reads "A".
    /// </summary>
    [Serializable]
    public class PropertyValue<T> : IDictionary<String, T>
    {
        private readonly Dictionary<String, T> _valueDictionary = new Dictionary<String, T>();

        public T value
        {
            get
            {
                // With one entry the result is that entry; with several, whichever entry the
                // dictionary enumerates first; with none, default(T).
                if ( this._valueDictionary.Count >= 1 )
                {
                    return this._valueDictionary.First().Value;
                }
                return default(T);
            }
            set
            {
                // Writing reuses the first existing key, so setting "B" after {"Title":"A"}
                // overwrites "Title"; only an empty instance gets a new "value" key.
                var key = "value";
                if( this._valueDictionary.Count >= 1 )
                {
                    key = this._valueDictionary.First().Key;
                }
                this[ key ] = value;
            }
        }

        public T this[string key] 
        {
            get
            {
                // Unlike ListItem, reading a missing key here throws KeyNotFoundException.
                return this._valueDictionary[ key ];
            }
            set
            {
                this._valueDictionary[ key ] = value;
            }
        }

        /// <summary>
        /// Try getting the first 'value'.
        /// </summary>
        /// <param name="propertyValue"></param>
        /// <returns></returns>
        public Boolean TryGetValue( out T propertyValue )
        {
            // Gives the first entry's value and true, or default(T) and false when the dictionary
            // is empty.
            if( this._valueDictionary.Count >= 1 )
            {
                propertyValue = this._valueDictionary.First().Value;
                value = propertyValue;
                return true;
            }
            else
            {
                propertyValue = default(T);
                return false;
            }
        }

        public ICollection<String> Keys => _valueDictionary.Keys;
        public ICollection<T> Values => _valueDictionary.Values;
        public Int32 Count => _valueDictionary.Count;
        public Boolean IsReadOnly => ( ( ICollection<KeyValuePair<String, T>> )_valueDictionary ).IsReadOnly;

        public void Add(String key, T value)
        {
            this._valueDictionary.Add( key, value );
        }

        public void Add(KeyValuePair<String, T> item)
        {
            ( ( ICollection<KeyValuePair<String, T>> )this._valueDictionary ).Add( item );
        }

        public void Clear()
        {
            this._valueDictionary.Clear();
        }

        public Boolean Contains(KeyValuePair<String, T> item)
        {
            return this._valueDictionary.Contains( item );
        }

        public Boolean ContainsKey(String key)
        {
            return this._valueDictionary.ContainsKey( key );
        }

        public void CopyTo(KeyValuePair<String, T>[] array, Int32 arrayIndex)
        {
            ( ( ICollection<KeyValuePair<String, T>> )this._valueDictionary ).CopyTo( array, arrayIndex );
        }

        public IEnumerator<KeyValuePair<String, T>> GetEnumerator()
        {
            return _valueDictionary.GetEnumerator();
        }

        public Boolean Remove(String key)
        {
            return this._valueDictionary.Remove( key );
        }

        public Boolean Remove(KeyValuePair<String, T> item)
        {
            return ( ( ICollection<KeyValuePair<String, T>> )this._valueDictionary ).Remove( item );
        }

        public Boolean TryGetValue(String key, out T value)
        {
            return this._valueDictionary.TryGetValue( key, out value );
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return this._valueDictionary.GetEnumerator();
        }
    }

    /// <summary>
    /// Plain mapping of regional settings; every member binds by name and has no logic.
    /// </summary>
    public class RegionalSettings
    {
        public Int32 AdjustHijriDays { get; set; }
        public Int32 AlternateCalendarType { get; set; }
        public String AM { get; set; }
        public Int32 CalendarType { get; set; }
        public Int32 Collation { get; set; }
        public Int32 CollationLCID { get; set; }
        public Int32 DateFormat { get; set; }
        public String DateSeparator { get; set; }
        public String DecimalSeparator { get; set; }
        public String DigitGrouping { get; set; }
        public Int32 FirstDayOfWeek { get; set; }
        public Int32 FirstWeekOfYear { get; set; }
        public Boolean IsEastAsia { get; set; }
        public Boolean IsRightToLeft { get; set; }
        public Boolean IsUIRightToLeft { get; set; }
        public String ListSeparator { get; set; }
        public Int32 LocaleId { get; set; }
        public String NegativeSign { get; set; }
        public Int32 NegNumberMode { get; set; }
        public String PM { get; set; }
        public String PositiveSign { get; set; }
        public Boolean ShowWeeks { get; set; }
        public String ThousandSeparator { get; set; }
        public Boolean Time24 { get; set; }
        public Int32 TimeMarkerPosition { get; set; }
        public String TimeSeparator { get; set; }
        public Int32 WorkDayEndHour { get; set; }
        public Int32 WorkDays { get; set; }
        public Int32 WorkDayStartHour { get; set; }
    }

    /// <summary>
    /// results and value are two names for the same list, so JSON carrying either array fills it
    /// and code can read through either property.
    /// </summary>
    public class Results<T> : RestObject, IResults<T>
    {
        protected List<T> _results = new List<T>();
        public List<T> results
        {
            // Recreates the list if a subclass has set the protected field to null, so readers
            // never get null.
            get => _results ?? ( _results = new List<T>() );
            // Assigning null stores an empty list instead.
            set => _results = value ?? new List<T>();
        }
        public List<T> value 
        { 
            get => results; 
            set => results = value; 
        }
        /// <summary>
        /// Copied across by ResultsConverter together with __metadata.
        /// </summary>
        public String __next { get; set; }
    }

    /// <summary>
    /// An IList&lt;T&gt; view over _results, so Json.NET fills it straight from a bare JSON array;
    /// ResultsConverter uses it for that case.
    /// </summary>
    public class ResultsList<T> : Results<T>, IList<T>
    {
        public T this[int index] 
        { 
            get => ( (IList<T>)_results )[ index ]; 
            set => ( (IList<T>)_results )[ index ] = value;
        }

        public int Count => ( (ICollection<T> )_results ).Count;
        public bool IsReadOnly => ( (ICollection<T> )_results ).IsReadOnly;

        public void Add(T item)
        {
            ( (ICollection<T> )_results ).Add( item );
        }

        public void Clear()
        {
            ( (ICollection<T> )_results ).Clear();
        }

        public bool Contains(T item)
        {
            return ( ( ICollection<T> )_results ).Contains( item );
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            ( ( ICollection<T> )_results ).CopyTo( array, arrayIndex );
        }

        public IEnumerator<T> GetEnumerator()
        {
            return ( ( ICollection<T> )_results ).GetEnumerator();
        }

        public int IndexOf(T item)
        {
            return ( ( IList<T> )_results ).IndexOf( item );
        }

        public void Insert(int index, T item)
        {
            ( ( IList<T> )_results ).Insert( index, item );
        }

        public bool Remove(T item)
        {
            return ( ( ICollection<T> )_results ).Remove( item );
        }

        public void RemoveAt(int index)
        {
            ( ( IList<T> )_results ).RemoveAt( index );
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return ( ( ICollection<T> )_results ).GetEnumerator();
        }
    }

    /// <summary>
    /// CanConvert accepts every type, so the converter acts only where the attribute names it.
    /// </summary>
    public class ResultsConverter<U, T> : JsonConverter where U : IResults<T>, new()
    {
        public override bool CanConvert(Type objectType)
        {
            return true;
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Date handling is turned off so date-like strings stay strings instead of becoming
            // DateTime values.
            reader.DateParseHandling = DateParseHandling.None;
            var tok = reader.TokenType;
            if ( tok == JsonToken.StartObject || tok == JsonToken.StartArray )
            {
                // Arrays load into ResultsList<T> and objects into Results<T>; neither carries
                // this converter, so loading them does not call back into ReadJson. ToObject here
                // takes no serializer argument, so the caller's serializer settings are not used
                // for this step.
                IResults<T> res = tok == JsonToken.StartArray
                    ? JArray.Load( reader ).ToObject<ResultsList<T>>()
                    : JObject.Load( reader ).ToObject<Results<T>>();

                var r = new U();
                var rr = res?.results ?? new List<T>();
                r.results = rr;
                // The object cast allows the type test on the generic U; paging link and metadata
                // are copied only when both sides derive from Results<T>.
                if ( ( object )r is Results<T> target && res is Results<T> source )
                {
                    target.__next = source.__next;
                    target.__metadata = source.__metadata;
                }

                return r;
            }
            else
            {
                // Any other token, such as a plain value or null, is read as a single T rather
                // than as the collection type.
                serializer.DateParseHandling = DateParseHandling.None;
                return serializer.Deserialize<T>( reader );
            }
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            // A value that is not IResults<T> writes nothing.
            if ( !( value is IResults<T> r ) )
            {
                return;
            }

            // Output is always an object built from a fresh Results<T>, never a bare array, and
            // the original __next and __metadata are not written.
            var sur = new Results<T> { results = r.results };
            serializer.Serialize( writer, sur );
        }
    }

    /// <summary>
    /// Envelope whose single member "d" holds the payload of the response.
    /// </summary>
    public class RootObject<T>
    {
        public T d { get; set; }
    }
    /// <summary>
    /// Metadata block for an entity; the type name comes from TypeMetadata.
    /// </summary>
    public class VerboseMetadata : TypeMetadata
    {
        public String id { get; set; }
        public String uri { get; set; }
        public String etag { get; set; }
    }

    public class TypeMetadata
    {
        public String type { get; set; }
    }

    /// <summary>
    /// Base for entities that carry a __metadata block.
    /// </summary>
    public class RestObject
    {
        public VerboseMetadata __metadata { get; set; }
    }

    public class ExistsResponse
    {
        public Boolean Exists { get; set; }
        /// <summary>
        /// Alias so both {"Exists":true} and {"value":true} set the same flag.
        /// </summary>
        public Boolean value { get => Exists; set => Exists = value; }
    }

    public class EmptyRestResponseObject
    {
    }

    /// <summary>
    /// Holds only the uri of a link entry.
    /// </summary>
    public class Deferred
    {
        public string uri { get; set; }
    }

    /// <summary>
    /// Generic key, value and value-type triple, used as the element type of UserProfileProperties.
    /// </summary>
    public class KeyValue
    {
        public String Key { get; set; }
        public String Value { get; set; }
        public String ValueType { get; set; }
    }

    [JsonConverter(typeof(ResultsConverter<Sites, Site>))]
    public class Sites : Results<Site>
    {
    }

    public class Site : RestObject
    {
        public Guid Id { get; set; }
        public Guid HubSiteId { get; set; }
        public String Url { get; set; }
        public Web RootWeb { get; set; }
        public Changetoken CurrentChangeToken { get; set; }
    }

    [JsonConverter(typeof(ResultsConverter<TaxonomyKeyWords, TaxonomyKeyWord>))]
    public class TaxonomyKeyWords : Results<TaxonomyKeyWord>
    {
    }

    /// <summary>
    /// Plain mapping of a keyword or term entry; TermGuid is kept as a string rather than parsed.
    /// </summary>
    public class TaxonomyKeyWord : RestObject
    {
        public String Label { get; set; }
        public String TermGuid { get; set; }
        public Int32 WssId { get; set; }
    }
    public class TaxonomySuggestion
    {
        /// <summary>
        /// String and list members start non-null, so a suggestion built in code or from partial
        /// JSON can be read without null checks; Synonyms has no default and may be null.
        /// </summary>
        public String Description { get; set; } = String.Empty;
        public String DefaultLabel { get; set; } = String.Empty;
        public List<String> Completions { get; set; } = new List<String>();
        public String Id { get; set; } = String.Empty;
        public List<String> Paths { get; set; } = new List<String>();
        public List<String> Starts { get; set; } = new List<String>();
        public Boolean IsKeyword { get; set; } = false;
        public Boolean IsSynonym { get; set; } = false;

        public String Synonyms { get; set; }
    }

    public class TaxonomySuggestionGroup
    {
        public Boolean IsNewKeyword { get; set; } = false;
        public List<TaxonomySuggestion> Suggestions { get; set; } = new List<TaxonomySuggestion>();
        public String Header { get; set; } = String.Empty;
        /// <summary>
        /// Defaults to true, so a group is available for tagging unless the data sets it otherwise.
        /// </summary>
        public Boolean AvailableForTagging { get; set; } = true;
    }

}
