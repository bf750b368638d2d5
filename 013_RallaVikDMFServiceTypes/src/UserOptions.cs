/*
 * Holds every per-user setting and loads, reloads and saves them as one set. Most settings are
 * properties tagged with UserOptionAttribute whose getters call EnsureOption, which reads the
 * attribute by reflection and creates one UserOption<T> per attribute name in the shared,
 * case-insensitive _options dictionary. A new option is seeded from userOptions.json.config in the
 * store's Config folder when that file has an entry under the same name. A few structured settings
 * are plain fields built in the constructor and never enter _options. Reload and Update walk
 * _options first and then name each of those fields, so a new field-backed setting must be added
 * to both.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.IO;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.ServiceTypes
{
	/// <summary>
	/// Only DataMember fields take part in data contract serialization; _index is left out, so a
	/// deserialized copy starts with its counter at zero.
	/// </summary>
	[DataContract]
	public class UserOptions
	{
		/// <summary>
		/// Const so it can appear in attribute arguments; for example "_DMF_" +
		/// "EnablePersonalViewsUI" gives the third argument "_DMF_EnablePersonalViewsUI" on the
		/// Advanced options.
		/// </summary>
		private const string LocStringIdPrefix = "_DMF_";

		/// <summary>
		/// Attribute name to option, compared ordinal and case-insensitively, so "DialogMaxed" and
		/// "dialogmaxed" would share one entry; within this class only EnsureOption adds to it.
		/// </summary>
		[DataMember]
		private readonly ConcurrentDictionary<string, IUserOption> _options;
		[DataMember]
		private readonly XmlUserOption<Dictionary<string, double>> _columnWidths;
		[DataMember]
		private readonly XmlUserOption<List<CorporateFilingTag>> _recentTags;
		[DataMember]
		private readonly JsonUserOption<ModeOptions> _outlookModeOptions;
		[DataMember]
		private readonly JsonUserOption<PropertyFieldMapping> _emailFieldMapping;
		[DataMember]
		private readonly JsonUserOption<SaveOnSendMessageClassConfiguration> _saveOnSendConfiguration;
		[DataMember]
		private readonly XmlUserOption<string> _treeNodesToHide;
		[DataMember]
		private readonly DictionaryUserOption<Boolean> _extensionState;
		[DataMember]
		private readonly DictionaryUserOption<Boolean> _mailboxMonitoring;
		/// <summary>
		/// Kept so that Reload reads the same file the constructor read.
		/// </summary>
		[DataMember]
		private readonly string _configurationFilePath;
		/// <summary>
		/// Last parsed contents of userOptions.json.config; not readonly because Reload replaces
		/// it, and the code null-checks it before every lookup.
		/// </summary>
		[DataMember]
		private Dictionary<string, object> _optionsFromConfigurationFile;

		/// <summary>
		/// Path of the second policy file, kept for the repeat merge in Reload.
		/// </summary>
		[DataMember]
		private readonly string _extensionStateFilePath;
		/// <summary>
		/// Reassigned by each read attempt; used only when the read reports success.
		/// </summary>
		[DataMember]
		private Dictionary<string, bool> _extensionStateFromConfigurationFile;
		
		/// <summary>
		/// Source of the ordering Index that GetOptions sorts by; EnsureOptions resets it to zero
		/// before reading the option properties.
		/// </summary>
		private int _index;

		public UserOptions(string storePath)
		{
			_configurationFilePath = Path.Combine(storePath, Path.Combine("Config", "userOptions.json.config"));
			// The Try result is ignored here; EnsureOption null-checks the dictionary, and a name
			// with no entry gets an option without a policy value.
			JsonSerializer.TryDeserializeFromFile(_configurationFilePath, out _optionsFromConfigurationFile);			
			
			// Must exist before EnsureOptions, since each option getter stores its result here
			// through GetOrAdd.
			_options = new ConcurrentDictionary<string, IUserOption>(StringComparer.OrdinalIgnoreCase);

			// Call each property and create its IUserOption instance
			EnsureOptions();
			
			_columnWidths = new XmlUserOption<Dictionary<string, double>>("ColumnWidths", new Dictionary<string, double>());
			_recentTags = new XmlUserOption<List<CorporateFilingTag>>("RecentTags", new List<CorporateFilingTag>());
			// The three JSON-backed settings get no default value, unlike the XML ones beside
			// them, which start from an empty collection or a fixed string.
			_outlookModeOptions = new JsonUserOption<ModeOptions>("OutlookModeOptions");
			_emailFieldMapping = new JsonUserOption<PropertyFieldMapping>("EmailFieldMapping");
			_saveOnSendConfiguration = new JsonUserOption<SaveOnSendMessageClassConfiguration>("SaveOnSendConfiguration");
			_treeNodesToHide = new XmlUserOption<string>("TreeNodesToHide", "Form Templates" + Environment.NewLine + "Style Library" + Environment.NewLine + "Site Assets");
			_extensionState = new DictionaryUserOption<bool>("ExtensionState", new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase));
			_extensionStateFilePath = Path.Combine(storePath, Path.Combine("Config", "extensionStates.json.config"));
			// The merge happens only when the file parses; otherwise the extension state stays as
			// its own constructor left it.
			if (JsonSerializer.TryDeserializeFromFile(_extensionStateFilePath, out _extensionStateFromConfigurationFile))
			{
				_extensionState.MergePolicies(_extensionStateFromConfigurationFile);
			}
			_mailboxMonitoring = new DictionaryUserOption<bool>("MailboxMonitoring", new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase));
			
			// When RegistryUtils.HasUserOptions() reports false, Update runs at once, so on this
			// first construction every non-hidden, non-policy option and each field-backed setting
			// has its Update called with the values just created.
			if (!RegistryUtils.HasUserOptions())
			{
				Update();
			}

		}

		/// <summary>
		/// Re-reads userOptions.json.config and refreshes each option already in _options: one with
		/// an entry in the file gets Reload(policyValue), the rest get Reload(). The constructor
		/// has already created every attributed option, so this loop covers them all.
		/// </summary>
		public void Reload()
		{
			JsonSerializer.TryDeserializeFromFile(_configurationFilePath, out _optionsFromConfigurationFile);
			
			foreach (var pair in _options)
			{
				// Lookup is by attribute name, not property name; if the file maps
				// "FileListReturnRows" to 100 that option reloads with 100, and once the key is
				// gone from the file a later Reload calls the parameterless overload for it.
				if (_optionsFromConfigurationFile != null && _optionsFromConfigurationFile.TryGetValue(pair.Key, out var policyValue))
					pair.Value.Reload(policyValue);
				else
					pair.Value.Reload();
			}

			// The field-backed settings are not in _options, so each one is reloaded by name here.
			_outlookModeOptions.Reload();
			_emailFieldMapping.Reload();
			_saveOnSendConfiguration.Reload();
			_treeNodesToHide.Reload();
			_columnWidths.Reload();
			_recentTags.Reload();
			_extensionState.Reload();
			// Merged again after _extensionState.Reload(), following the constructor's order of
			// create and then merge.
			if (JsonSerializer.TryDeserializeFromFile(_extensionStateFilePath, out _extensionStateFromConfigurationFile))
			{
				_extensionState.MergePolicies(_extensionStateFromConfigurationFile);
			}
			_mailboxMonitoring.Reload();
		}

		/// <summary>
		/// Calls Update on each option that is neither in the Hidden category nor flagged as
		/// Policy, then on every field-backed setting without a filter. For example
		/// TempAttachmentNameWhenScanInProgress is declared Hidden and is skipped by the loop.
		/// </summary>
		public void Update()
		{
			foreach (var pair in _options.Where(x => x.Value.Category != UserOptionCategory.Hidden && x.Value.Policy == false))
				pair.Value.Update();

			_outlookModeOptions.Update();
			_emailFieldMapping.Update();
			_saveOnSendConfiguration.Update();
			_treeNodesToHide.Update();
			_columnWidths.Update();
			_recentTags.Update();
			_extensionState.Update();
			_mailboxMonitoring.Update();
		}

		/// <summary>
		/// Resolves the calling getter to its attribute and returns the one option stored under the
		/// attribute's name, creating it on first request. The cast requires that every getter
		/// whose names match case-insensitively uses the same T; a different T for an existing
		/// entry throws InvalidCastException. The key is the attribute's name: OutlookFormat is
		/// stored under "MSGFilenameFormat".
		/// </summary>
		private UserOption<T> EnsureOption<T>(MethodBase method)
		{
			// GetOptionInfo, and so the _index increment, runs on every getter call, not only when
			// a new option is created.
			var optionInfo = GetOptionInfo(method);
			// ConcurrentDictionary.GetOrAdd may run this factory more than once when threads race,
			// but only one result is stored and every caller gets that stored instance.
			return (UserOption<T>)_options.GetOrAdd(optionInfo.Name, key =>
			{
				// Whatever the UserOption<T> constructor throws for the file's value is swallowed,
				// so one bad entry in the policy file cannot stop the option, or the constructor's
				// EnsureOptions pass, from being created.
				try
				{
					if (_optionsFromConfigurationFile != null && _optionsFromConfigurationFile.TryGetValue(optionInfo.Name, out var policyValue))
						return new UserOption<T>(optionInfo, policyValue);
				}
				catch
				{
					// fall back to the default value
				}
				// Reached when there is no parsed file, no entry for this name, or the policy
				// constructor threw; the option is created with null in place of a policy value.
				return new UserOption<T>(optionInfo, null);
			});
		}

		/// <summary>
		/// Maps a property getter back to its property and returns that property's
		/// UserOptionAttribute, stamped with the next _index. A getter's runtime name is "get_"
		/// plus the property name, so Substring(4) turns "get_DialogMaxed" into "DialogMaxed"; a
		/// method that is not special-named is searched for the attribute itself.
		/// </summary>
		private UserOptionAttribute GetOptionInfo(MethodBase method)
		{
			MemberInfo member = method;
			if (method.IsSpecialName)
				member = method.DeclaringType?.GetProperty(method.Name.Substring(4));

			// If GetProperty finds nothing the result is null, and EnsureOption then fails on
			// optionInfo.Name; if the member has no UserOptionAttribute, First() throws
			// InvalidOperationException.
			var optionInfo = member != null ? member.GetCustomAttributes(false).OfType<UserOptionAttribute>().First() : null;
			if (optionInfo != null)
			{
				// On a fresh instance EnsureOptions hands out 0, 1, 2 and so on, in the order
				// GetProperties returns the attributed properties.
				optionInfo.Index = _index;
				_index++;
			}
			return optionInfo;
		}

		/// <summary>
		/// Forces every attributed option into _options by reading each such property through
		/// reflection and discarding the value; the getter's EnsureOption call does the real work.
		/// Properties without UserOptionAttribute, such as ColumnWidths, are filtered out, so their
		/// backing fields are never read here.
		/// </summary>
		private void EnsureOptions()
		{
			_index = 0;
			foreach (var property in GetType().GetProperties().Where(p => Attribute.IsDefined(p, typeof(UserOptionAttribute))))
				property.GetValue(this);
		}

		/// <summary>
		/// Returns the options of one category, sorted by the Index each received when created.
		/// EnsureOptions runs first so every attributed option is present; GetOrAdd does not
		/// replace existing entries, so the order set at construction holds. A category that no
		/// option uses yields an empty list.
		/// </summary>
		public IList<IUserOption> GetOptions(UserOptionCategory category)
		{
			EnsureOptions();
			return _options.Where(o => o.Value.Category == category).OrderBy(x => x.Value.Index).Select(o => o.Value).ToList();
		}

		#region | 	Options	 |

		/// <summary>
		/// The field-backed settings have plain getters and no UserOptionAttribute, so
		/// EnsureOptions and GetOptions never see them.
		/// </summary>
		public XmlUserOption<Dictionary<string, double>> ColumnWidths
		{
			get {
				return this._columnWidths;
			}
		}
		public XmlUserOption<List<CorporateFilingTag>> RecentTags
		{
			get {
				return this._recentTags;
			}
		}

		// outlook
		public JsonUserOption<ModeOptions> OutlookModeOptions
		{
			get {
				return this._outlookModeOptions;
			}
		}
		public JsonUserOption<PropertyFieldMapping> EmailFieldMapping
		{
			get {
				return this._emailFieldMapping;
			}
		}
		public JsonUserOption<SaveOnSendMessageClassConfiguration> SaveOnSendConfiguration
		{
			get {
				return this._saveOnSendConfiguration;
			}
		}

		public XmlUserOption<string> TreeNodesToHide
		{
			get {
				return this._treeNodesToHide;
			}
		}
		public DictionaryUserOption<bool> ExtensionState
		{
			get {
				return this._extensionState;
			}
		}

		public DictionaryUserOption<bool> MailboxMonitoring
		{
			get {
				return this._mailboxMonitoring;
			}
		}
		
		/// <summary>
		/// The attribute's first argument is the key in _options and in the policy file, the second
		/// the default, here false; the getter passes its own method to EnsureOption.
		/// </summary>
		[UserOption("DialogMaxed", false)]
		public UserOption<bool> DialogMaxed{
			get {
				// GetCurrentMethod must be called in the getter itself: called from a helper it
				// would return the helper, which is not special-named and carries no
				// UserOptionAttribute, so First() would throw.
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("WindowMaxed", false)]
		public UserOption<bool> WindowMaxed
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DialogLastMode", "")]
		public UserOption<string> DialogLastMode
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("LastMode", "")]
		public UserOption<string> LastMode
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("LastFilterColumnName", "")]
		public UserOption<string> LastFilterColumnName
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("OutlookView", "")]
		public UserOption<string> OutlookView
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// One of the bool options that default to true; most bool options here default to false.
		/// </summary>
		[UserOption("PreviewPaneMode", true)]
		public UserOption<bool> PreviewPaneMode
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableUseTheseValuesField", false)]
		public UserOption<bool> EnableUseTheseValuesField
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("AutoCheckInWithReqCheckOut", false)]
		public UserOption<bool> AutoCheckInWithReqCheckOut
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("CalculatedFieldsForProfiling", "")]
		public UserOption<string> CalculatedFieldsForProfiling
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("OutlookInsertInfoToAttachmentFileName", "")]
		public UserOption<string> OutlookInsertInfoToAttachmentFileName
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("EDLSDoNotShowPrivateBox", false)]
		public UserOption<bool> EDLSDoNotShowPrivateBox
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DisableOutlookPreview", false)]
		public UserOption<bool> DisableOutlookPreview
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("FillInEmailAddressFields", false)]
		public UserOption<bool> FillInEmailAddressFields
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// An int option: the default 50 is stored under "FileListReturnRows", the same text as the
		/// property name.
		/// </summary>
		[UserOption("FileListReturnRows", 50)]
		public UserOption<int> FileListReturnRows
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// The link options below hold absolute link strings as defaults, typed as plain strings
		/// with no parsing in this class.
		/// </summary>
		[UserOption("HelpWebSite", "https://support.vendor.example")]
		public UserOption<string> HelpWebSite
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ContactUsPath", "https://www.vendor.example/link/contactus/")]
		public UserOption<string> ContactUsPath
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("LVTSupportArticlePath", "https://www.vendor.example/link/support/listviewthresholdexceeded/")]
		public UserOption<string> LVTSupportArticlePath
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("FeedbackFormPath", "https://www.vendor.example/link/feedback/")]
		public UserOption<string> FeedbackFormPath
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Stored under "MSGFilenameFormat" though the property is OutlookFormat; the policy file
		/// and _options use the key, callers use the property.
		/// </summary>
		[UserOption("MSGFilenameFormat", "[SenderName]_[SentOnAsGMT]_[Subject_First20]")]
		public UserOption<string> OutlookFormat
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Key "MSGAutomaticType" differs from the property name DefaultContentType; the default is
		/// the text "Email".
		/// </summary>
		[UserOption("MSGAutomaticType", "Email")]
		public UserOption<string> DefaultContentType
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Key "OfficeFilenameFormat" and property OfficeFileNameFormat differ only in case.
		/// </summary>
		[UserOption("OfficeFilenameFormat", "(Name)")]
		public UserOption<string> OfficeFileNameFormat
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Stored under "ChildNodesToTriggerFilter" with default 200; NodestoBlock below uses
		/// "ChildNodesToBlockShowAll" with default 500.
		/// </summary>
		[UserOption("ChildNodesToTriggerFilter", 200)]
		public UserOption<int> NodestoTrigger
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ChildNodesToBlockShowAll", 500)]
		public UserOption<int> NodestoBlock
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Key "FilterMinCharLength" with default 2, exposed as MinFilterLength.
		/// </summary>
		[UserOption("FilterMinCharLength", 2)]
		public UserOption<int> MinFilterLength
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DeleteOnSave", false)]
		public UserOption<bool> DeleteOnSave
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// The three Disp* properties are keyed by their longer "Display...Button" names, and all
		/// three default to true.
		/// </summary>
		[UserOption("DisplayCreateFolderButton", true)]
		public UserOption<bool> DispCreateFolder
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DisplayCreateDocumentSetButton", true)]
		public UserOption<bool> DispCreateDocumentSet
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DisplayCreateDocLibButton", true)]
		public UserOption<bool> DispCreateLibrary
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DeleteLocalFileOnUpload", false)]
		public UserOption<bool> DeleteLocalFileOnUpload
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("InformOfGoodSave", true)]
		public UserOption<bool> InformOfGoodSave
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("RemoveInvalidChars", true)]
		public UserOption<bool> RemoveInvalidChars
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("EmailAddendums", false)]
		public UserOption<bool> EmailAddendums
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ReuseEmailPropertiesToApplyToAttachments", true)]
		public UserOption<bool> ReuseEmailPropertiesToApplyToAttachments
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("UniqueIDDuplicateCheck", false)]
		public UserOption<bool> UniqueIDDuplicateCheck
		{
			get
			{
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DontPromptToOverwriteDuplicates", true)]
		public UserOption<bool> DontPromptToOverwriteDuplicates
		{
			get
			{
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Key "OfficeFilenameLocked" pairs with LockEmailFormat's "MSGFilenameLocked" below; both
		/// default to false.
		/// </summary>
		[UserOption("OfficeFilenameLocked", false)]
		public UserOption<bool> LockFileFormat
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("EnableAdvancedBrowserSearch", false)]
		public UserOption<bool> AdvBrowserSearch
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// Enum options pass an enum member as default, and the getter calls EnsureOption with that
		/// same enum type as T.
		/// </summary>
		[UserOption("DisplayFoldersInFileList", DisplayFoldersInFileListOption.DeterminedByView)]
		public UserOption<DisplayFoldersInFileListOption> DisplayFoldersInFileList
		{
			get {
				return EnsureOption<DisplayFoldersInFileListOption>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("MSGFilenameLocked", false)]
		public UserOption<bool> LockEmailFormat
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Key "TitleFieldVisibility", exposed as TitleField, an int that defaults to 0.
		/// </summary>
		[UserOption("TitleFieldVisibility", 0)]
		public UserOption<int> TitleField
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Key "LanguageCulture"; the empty-string default is stored as is.
		/// </summary>
		[UserOption("LanguageCulture", "")]
		public UserOption<string> LanguageField
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("MaximumRecentFiles", 30)]
		public UserOption<int> MaximumRecentFiles
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("SiteNamesStyle", 1)]
		public UserOption<int> SiteNamesStyle
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Default TraceLevel.Exception, so T here is TraceLevel.
		/// </summary>
		[UserOption("LoggingLevel", TraceLevel.Exception)]
		public UserOption<TraceLevel> LoggingLevel
		{
			get {
				return EnsureOption<TraceLevel>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SaveOnSend", false)]
		public UserOption<bool> SaveOnSend
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SaveOnSendNoRules", false)]
		public UserOption<bool> SaveOnSendNoRules
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("AutomaticFilingEnabled", false)]
		public UserOption<bool> AutomaticFilingEnabled
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("CEFField", "")]
		public UserOption<string> CEFField
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("OutgoingCEFField", "")]
		public UserOption<string> OutgoingCEFField
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("OutlookPEFHackEnabled", false)]
		public UserOption<bool> OutlookPEFHackEnabled
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SaveOnSendRules", "")]
		public UserOption<string> SaveOnSendRules
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("MySharePointLocation", "Dock Right")]
		public UserOption<string> MySharePointLocation
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DisableOutlookNavigateToSite", true)]
		public UserOption<bool> DisableOutlookNavigateToSite
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseHttpGetForDownload", false)]
		public UserOption<bool> UseHttpGetForDownload
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("EnableFileNameProfilingField", false)]
		public UserOption<bool> EnableFileNameProfilingField
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableRetentionLabelProfiling", false)]
		public UserOption<bool> EnableRetentionLabelProfiling
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("CustomFavoriteAssembly", "")]
		public UserOption<string> CustomFavoriteAssembly
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("CustomAddendumAssembly", "")]
		public UserOption<string> CustomAddendumAssembly
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ShowOpenVersionsOnMenu", false)]
		public UserOption<bool> ShowOpenVersionsOnMenu
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableStickyViews", false)]
		public UserOption<bool> EnableStickyViews
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SaveStubMessage", false)]
		public UserOption<bool> SaveStubMessage
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("CreateMapiFolder", false)]
		public UserOption<bool> CreateMapiFolder
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("DisableRecycleBin", true)]
		public UserOption<bool> DisableRecycleBin
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("LoadExcelAddInsOnOpen", false)]
		public UserOption<bool> LoadExcelAddInsOnOpen
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("RunWordAutoExecMacrosOnOpen", true)]
		public UserOption<bool> RunWordAutoExecMacrosOnOpen
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("RemoveAllDocumentPropertiesOnSave", false)]
		public UserOption<bool> RemoveAllDocumentPropertiesOnSave
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("UseOutlookNamingConventionForMsgAttachments", false)]
		public UserOption<bool> UseOutlookNamingConventionForMsgAttachments
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("RecentFilesColumns", "")]
		public UserOption<string> RecentFilesColumns
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("OpenCsvInExcel", false)]
		public UserOption<bool> OpenCsvInExcel
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DefaultLastModeToFavourites", false)]
		public UserOption<bool> DefaultLastModeToFavourites
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableToolTipDisplayForFolderDescription", false)]
		public UserOption<bool> EnableToolTipDisplayForFolderDescription
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("MaximumBulkFileCount", 100)]
		public UserOption<int> MaximumBulkFileCount
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// The default is 0; this class passes the value on unchanged.
		/// </summary>
		[UserOption("MaxDegreeOfParallelism", 0)]
		public UserOption<int> MaxDegreeOfParallelism
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("DisplayMetadataColumnsOnCopyMove", false)]
		public UserOption<bool> DisplayMetadataColumnsOnCopyMove
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("DisableUploadEmailOfflineButton", false)]
		public UserOption<bool> DisableUploadEmailOfflineButton
		{
			get
			{
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("PerformFavouritePeriodicCleanup", false)]
		public UserOption<bool> PerformFavouritePeriodicCleanup
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("FavouriteInactivityPeriod", 30)]
		public UserOption<int> FavouriteInactivityPeriod
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowUploadProgressDialog", false)]
		public UserOption<bool> ShowUploadProgressDialog
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowRallaVikGroupOnOfficeHomeTab", true)]
		public UserOption<bool> ShowRallaVikGroupOnOfficeHomeTab
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowLastSearchResults", false)]
		public UserOption<bool> ShowLastSearchResults
		{
			get
			{
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("HighlightCheckedOutFiles", false)]
		public UserOption<bool> HighlightCheckedOutFiles
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("HighlightDeclaredAsRecordFiles", false)]
		public UserOption<bool> HighlightDeclaredAsRecordFiles
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("HighlightFilesOnHold", false)]
		public UserOption<bool> HighlightFilesOnHold
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// PredictiveEmailFilingLevel and PredictiveEmailFilingType below each take their own enum
		/// type as T.
		/// </summary>
		[UserOption("PredictiveEmailFilingLevel", PredictiveFilingLevel.Manual)]
		public UserOption<PredictiveFilingLevel> PredictiveEmailFilingLevel
		{
			get {
				return EnsureOption<PredictiveFilingLevel>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ColumnsToNeverReuse", "")]
		public UserOption<string> ColumnsToNeverReuse
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("CustomOfflinePath", "")]
		public UserOption<string> CustomOfflinePath
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("UseDestinationDefaultsOnCopyMove", false)]
		public UserOption<bool> UseDestinationDefaultsOnCopyMove
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("BlockServerSettingChanges", false)]
		public UserOption<bool> BlockServerSettingChanges
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("PredictiveEmailFilingType", PredictiveFilingType.TrackingTag)]
		public UserOption<PredictiveFilingType> PredictiveEmailFilingType
		{
			get {
				return EnsureOption<PredictiveFilingType>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DisplayFoldersAndDocumentSetsOnTop", false)]
		public UserOption<bool> DisplayFoldersAndDocumentSetsOnTop
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("StoreBackupLocation", "")]
		public UserOption<string> StoreBackupLocation
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableFarmIdForProtocolHandler", false)]
		public UserOption<bool> EnableFarmIdForProtocolHandler
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("IncomingRules", "")]
		public UserOption<string> IncomingRules
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableIncomingRules", false)]
		public UserOption<bool> EnableIncomingRules
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SaveStubMessageBlocked", false)]
		public UserOption<bool> SaveStubMessageBlocked
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ReuseContentTypeOnCopyMove", true)]
		public UserOption<bool> ReuseContentTypeOnCopyMove
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("UseDMFTakeOffline", false)]
		public UserOption<bool> UseDMFTakeOffline
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("PreviewPaneLocation", "Dock Bottom")]
		public UserOption<string> PreviewPaneLocation
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

        [UserOption("ExplorerPreviewPaneLocation", "Dock Bottom")]
        public UserOption<string> ExplorerPreviewPaneLocation
        {
            get
            {
                return EnsureOption<string>(MethodInfo.GetCurrentMethod());
            }
        }

        /// <summary>
        /// Defaults to SaveAttachmentsOption.SaveCompleteMessage; as with every option, an entry
        /// under "SaveAttachmentType" in the policy file is offered first.
        /// </summary>
        [UserOption("SaveAttachmentType", SaveAttachmentsOption.SaveCompleteMessage)]
		public UserOption<SaveAttachmentsOption> SaveAttachmentType
		{
			get {
				return EnsureOption<SaveAttachmentsOption>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("CustomTitleManagedProperty", "")]
		public UserOption<string> CustomTitleManagedProperty
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("OpenDocsAsReadOnlyByDefault", false)]
		public UserOption<bool> OpenDocsAsReadOnlyByDefault
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("RetainExistingPEFLocation", false)]
		public UserOption<bool> RetainExistingPEFLocation
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableGroupByViews", true)]
		public UserOption<bool> EnableGroupByViews
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("CheckForUniquePermissions", false)]
		public UserOption<bool> CheckForUniquePermissions
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableModernAuthentication", true)]
		public UserOption<bool> EnableModernAuthentication
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("TutorialWebSite", "https://www.vendor.example/link/tutorials/")]
		public UserOption<string> TutorialWebSite
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("CorporateRulesFilePath", "")]
		public UserOption<string> CorporateRulesFilePath
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("Outlook2017SecurityUpdateInfo", "https://www.vendor.example/link/support/oct2017update/")]
		public UserOption<string> Outlook2017SecurityUpdateInfo
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseClientSideSearchMask", false)]
		public UserOption<bool> UseClientSideSearchMask
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ClientSideSearchMaskLocation", "")]
		public UserOption<string> ClientSideSearchMaskLocation
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("CentralConfigurationLocation", "")]
		public UserOption<string> CentralConfigurationLocation
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// The default 5000000 fits easily in the int type; values are bounded by int's range of
		/// 2,147,483,647.
		/// </summary>
		[UserOption("MaximumPreviewFileSizeInBytes", 5000000)]
		public UserOption<int> MaximumPreviewFileSizeInBytes
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableCorporateFilingRules", true)]
		public UserOption<bool> EnableCorporateFilingRules
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("AutoFilterPersonalSites", 1)]
		public UserOption<int> AutoFilterPersonalSites
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SaveEmailsAsEml", true)]
		public UserOption<bool> SaveEmailsAsEml
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowUploadProgress", true)]
		public UserOption<bool> ShowUploadProgress
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// MaxFileUploadExceededBehaviourType.Warning is the default when the policy file has no
		/// usable entry.
		/// </summary>
		[UserOption("MaxFileUploadExceededBehaviour", MaxFileUploadExceededBehaviourType.Warning)]
		public UserOption<MaxFileUploadExceededBehaviourType> MaxFileUploadExceededBehaviour
		{
			get {
				return EnsureOption<MaxFileUploadExceededBehaviourType>(MethodInfo.GetCurrentMethod());
			}
		}
        [UserOption("SelectFolderNameViewByDefault", false)]
        public UserOption<bool> SelectFolderNameViewByDefault
        {
            get
            {
                return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
            }
        }

        [UserOption("RemoveSMimeEncryptionOnEmailSave", false)]
		public UserOption<bool> RemoveSMimeEncryptionOnEmailSave
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
        [UserOption("EnableFolderUpload", false)]
        public UserOption<bool> EnableFolderUpload
        {
            get
            {
                return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
            }
        }
        [UserOption("ShowOfficeTemplateOption", false)]
		public UserOption<bool> ShowOfficeTemplateOption
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowLinkAndContentTypeTemplateOptions", true)]
		public UserOption<bool> ShowLinkAndContentTypeTemplateOptions
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// EmailProfilingOption and DocumentProfilingOption share ProfilingOption as T and the same
		/// default.
		/// </summary>
		[UserOption("EmailProfilingOption", ProfilingOption.AllRequiredAndOptionalProperties)]
		public UserOption<ProfilingOption> EmailProfilingOption
		{
			get {
				return EnsureOption<ProfilingOption>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DocumentProfilingOption", ProfilingOption.AllRequiredAndOptionalProperties)]
		public UserOption<ProfilingOption> DocumentProfilingOption
		{
			get {
				return EnsureOption<ProfilingOption>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// Held as a string option; this class does not parse or validate the default.
		/// </summary>
		[UserOption("ConfigurationDataRefreshCronInterval", "0 0 * * *")]
		public UserOption<string> ConfigurationDataRefreshCronInterval
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ConfigurationDataMaxItemCount", 2000)]
		public UserOption<int> ConfigurationDataMaxItemCount
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// The three highlight colours are keyed "Background_..." rather than by property name and
		/// are plain string options.
		/// </summary>
		[UserOption("Background_CheckedOutFiles", "#FFFFC000")]
		public UserOption<string> HighlightCheckedOutFilesColor
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("Background_FilesOnHold", "#FFFFE1E1")]
		public UserOption<string> HighlightFilesOnHoldColor
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("Background_DeclaredAsRecordFiles", "#FFD3D3D3")]
		public UserOption<string> HighlightDeclaredAsRecordFilesColor
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("StopCorporateRuleEvaluationAfterFirstMatch", true)]
		public UserOption<bool> StopCorporateRuleEvaluationAfterFirstMatch
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SelectAllTagsInTheConfirmExistingFilingTagsDialog", true)]
		public UserOption<bool> SelectAllTagsInTheConfirmExistingFilingTagsDialog
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Stored under "StandardizeMaxFilesLimit" with default 50.
		/// </summary>
		[UserOption("StandardizeMaxFilesLimit", 50)]
		public UserOption<int> StandardizeMaxFilesLimit
		{
			get {
				return EnsureOption<int>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableSharePointActiveXControlForOpen", false)]
		public UserOption<bool> EnableSharePointActiveXControlForOpen
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableSharePointActiveXControlForOpenReadOnly", false)]
		public UserOption<bool> EnableSharePointActiveXControlForOpenReadOnly
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableSharePointActiveXControlForOpenPDF", false)]
		public UserOption<bool> EnableSharePointActiveXControlForOpenPDF
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowRefreshIndicatorForSharePointOnline", false)]
		public UserOption<bool> ShowRefreshIndicatorForSharePointOnline
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableEmailSaveLocationCategory", true)]
		public UserOption<bool> EnableEmailSaveLocationCategory
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("SetEmailFieldMappingToReadOnly", false)]
		public UserOption<bool> SetEmailFieldMappingToReadOnly
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("AutoCheckOutWordDocumentsOnOpen", true)]
		public UserOption<bool> AutoCheckOutWordDocumentsOnOpen
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("AutoCheckOutExcelWorkbooksOnOpen", true)]
		public UserOption<bool> AutoCheckOutExcelWorkbooksOnOpen
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("AutoCheckOutPowerPointPresentationsOnOpen", true)]
		public UserOption<bool> AutoCheckOutPowerPointPresentationsOnOpen
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("WhatsNewBaseUrl", "https://support.vendor.example/hc/en-us/sections/5731257027983-DMS")]
		public UserOption<string> WhatsNewBaseUrl
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ShowWhatsNewButton", true)]
		public UserOption<bool> ShowWhatsNewButton
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// SyncFavorites and SyncFavoritesLocation are independent entries in _options; this class
		/// does not link their values.
		/// </summary>
		[UserOption("SyncFavorites", false)]
		public UserOption<bool> SyncFavorites
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("SyncFavoritesLocation", "")]
		public UserOption<string> SyncFavoritesLocation
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// ColorScheme is a string option next to two bool options that both default to true.
		/// </summary>
		[UserOption("ColorScheme", "#FFFF6658")]
		public UserOption<string> ColorScheme
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ColorSchemeOptionUseOfficeColors", true)]
		public UserOption<bool> ColorSchemeOptionUseOfficeColors
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ColorSchemeOptionUseSystemColors", true)]
		public UserOption<bool> ColorSchemeOptionUseSystemColors
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("EnableSaveOnSendForSecondaryMailboxes", false)]
		public UserOption<bool> EnableSaveOnSendForSecondaryMailboxes
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		[UserOption("ProcessOnlyCurrentMailItemForOutgoingRules", false)]
		public UserOption<bool> ProcessOnlyCurrentMailItemForOutgoingRules
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// The only option declared Hidden: Update skips it, and GetOptions returns it only for the
		/// Hidden category.
		/// </summary>
		[UserOption("TempAttachmentNameWhenScanInProgress", "Safe Attachments Scan In Progress", Category = UserOptionCategory.Hidden)]
		public UserOption<string> TempAttachmentNameWhenScanInProgress
		{
			get {
				return EnsureOption<string>(MethodInfo.GetCurrentMethod());
			}
		}
		/// <summary>
		/// Advanced options pass a third argument built from LocStringIdPrefix;
		/// GetOptions(UserOptionCategory.Advanced) returns them in creation order.
		/// </summary>
		[UserOption("EnablePersonalViewsUI", true, LocStringIdPrefix + "EnablePersonalViewsUI", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> EnablePersonalViewsUI
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ShowSharedWithMeInFavourites", true, LocStringIdPrefix + "ShowSharedWithMeInFavorites", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> ShowSharedWithMeInFavourites
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ShowExternallySharedFiles", false, LocStringIdPrefix + "ShowExternallySharedFiles", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> ShowExternallySharedFiles
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// The third argument does not have to repeat the key; here it is built from
		/// "ShowStandardiseCommandInFileList" while the key is "ShowStandardizeCommandInFileList".
		/// </summary>
		[UserOption("ShowStandardizeCommandInFileList", false, LocStringIdPrefix + "ShowStandardiseCommandInFileList", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> ShowStandardizeCommandInFileList
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("ShowOpenInFileExplorerCommand", false, LocStringIdPrefix + "ShowOpenInFileExplorerCommand", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> ShowOpenInFileExplorerCommand
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("PromptVersionComments", false, LocStringIdPrefix + "PromptVersionComments", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> PromptVersionComments
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("SetOfficeDocumentTitleToFilename", false, LocStringIdPrefix + "SetOfficeDocumentTitleToFilename", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> SetOfficeDocumentTitleToFilename
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("AllowSaveWhenNoDocumentContentType", false, LocStringIdPrefix + "AllowSaveWhenNoDocumentContentType", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> AllowSaveWhenNoDocumentContentType
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("NavigateToLocationOnModeSwitch", true, LocStringIdPrefix + "NavigateToLocationOnModeSwitch", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> NavigateToLocationOnModeSwitch
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DisableAddFavoritesInSearchSiteTree", false, LocStringIdPrefix + "DisableAddFavoritesInSearchSiteTree", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> DisableAddFavoritesInSearchSiteTree
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("DontUseTypeAheadForManyChoices", false, LocStringIdPrefix + "DontUseTypeAheadForManyChoices", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> DontUseTypeAheadForManyChoices
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("EnableVirtualTree", false, LocStringIdPrefix + "EnableVirtualTree", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> EnableVirtualTree
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseDisplayTextForInsertLink", false, LocStringIdPrefix + "UseDisplayTextForInsertLink", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseDisplayTextForInsertLink
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseOriginalFileNameForInsertAttachment", false, LocStringIdPrefix + "UseOriginalFileNameForInsertAttachment", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseOriginalFileNameForInsertAttachment
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("InsertDocIDWithURL", false, LocStringIdPrefix + "InsertDocIdWithUrl", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> InsertDocIDWithURL
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseDocIdRedir", false, LocStringIdPrefix + "UseDocIdRedir", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseDocIdRedir
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseProtocolHandlerForLinks", false, LocStringIdPrefix + "UseProtocolHandlerForLinks", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseProtocolHandlerForLinks
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseOneDriveToOpenFiles", false, LocStringIdPrefix + "UseOneDriveToOpenFiles", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseOneDriveToOpenFiles
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// The third argument is "_DMF_UseOneDriveToOfficeDocs", which differs from the key text.
		/// </summary>
		[UserOption("UseOneDriveToOpenOfficeDocuments", false, LocStringIdPrefix + "UseOneDriveToOfficeDocs", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseOneDriveToOpenOfficeDocuments
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("OpenDocsAsProcess", false, LocStringIdPrefix + "OpenDocsAsProcess", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> OpenDocsAsProcess
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("OpenFilesDirectFromUNCPath", true, LocStringIdPrefix + "OpenFilesDirectFromUNCPath", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> OpenFilesDirectFromUNCPath
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseXPSForEmailPreview", false, LocStringIdPrefix + "UseXPSForEmailPreview", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseXPSForEmailPreview
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("PreventSavingToTeamsSharedLibraryRoot", false, LocStringIdPrefix + "PreventSavingToTeamsSharedLibraryRoot", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> PreventSavingToTeamsSharedLibraryRoot
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		[UserOption("UseDefaultCredentialsForDefaultProxy", false, LocStringIdPrefix + "UseDefaultCredentialsForDefaultProxy", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseDefaultCredentialsForDefaultProxy
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// Defaults to true, unlike most options in the Advanced group.
		/// </summary>
		[UserOption("UseAuthenticationBroker", true, LocStringIdPrefix + "UseAuthenticationBroker", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> UseAuthenticationBroker
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}

		/// <summary>
		/// To add an option, give it the attribute and a getter that calls EnsureOption with a
		/// matching T; EnsureOptions, Reload, Update and GetOptions then find it through _options.
		/// </summary>
		[UserOption("SendTelemetry", false, LocStringIdPrefix + "SendTelemetry", Category = UserOptionCategory.Advanced)]
		public UserOption<bool> SendTelemetry
		{
			get {
				return EnsureOption<bool>(MethodInfo.GetCurrentMethod());
			}
		}
		#endregion
	}
}
