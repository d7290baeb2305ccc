/*
 * Edits import rules for a window through data binding: it holds the rule list, the selected rule
 * and condition, and lookup lists (categories, users, bank accounts per user, database tags)
 * passed to the constructor, and raises PropertyChanged for the view. The Selected* properties
 * translate between lookup objects and the integer IDs or strings stored in the selected rule's
 * DataFields, creating DataFields on the first write. Rules are read in the constructor from a
 * binary file below the APPDATA folder and written back by serializing this whole object; only the
 * fields not marked NonSerialized (rules, rule hash, language flag) end up in the file. RuleHash
 * keeps each rule's hash from the last save, and window closing compares it with the current hash
 * to detect unsaved changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows;

using Finanzmanager.Import.Rule.Model;
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.Utilities.CustomTypes;

namespace Finanzmanager.Import.Rule.ViewModel {
    /// <summary>
    /// The whole instance is serialized by SaveRules; during deserialization no constructor or
    /// field initializer runs, so every NonSerialized field of the read copy stays null or zero,
    /// which is why RestoreRules only copies Rules and RuleHash from it.
    /// </summary>
    [Serializable]
    public class MainWindow : INotifyPropertyChanged {

		#region Commands

		/// <summary>
		/// NonSerialized, so a deserialized copy has no command table; only the instance built by
		/// the constructor fills it.
		/// </summary>
		[NonSerialized]
		private Dictionary<string, Command> _Commands = new Dictionary<string, Command>();

		/// <summary>
		/// Die Aktionen / Kommandos
		/// </summary>
		public Dictionary<string, Command> Commands {
			get { return _Commands; }
			set { _Commands = value; }
		}

		#endregion

		#region Workspace

		/// <summary>
		/// Rule that is selected to edit
		/// </summary>
		[NonSerialized]
		private Finanzmanager.Import.Rule.Model.Rule _SelectedRule;

		/// <summary>
		/// Condition that is selected to edit
		/// </summary>
		[NonSerialized]
		private Finanzmanager.Import.Rule.Model.Condition _SelectedCondition;

		/// <summary>
		/// Use english translation.
		/// </summary>
		private bool _UseEnglishTranslation;

		/// <summary>
		/// Collection of all available condition fields.
		/// </summary>
		[NonSerialized]
		private List<Finanzmanager.Import.Rule.Model.ConditionField> _AvailableConditionFields;

		/// <summary>
		/// Collection of all available condition operators.
		/// </summary>
		[NonSerialized]
		private List<Finanzmanager.Import.Rule.Model.ConditionOperator> _AvailableConditionOperators;

		/// <summary>
		/// available categories
		/// </summary>
		[NonSerialized]
		private List<Category> _AvailableCategories;

		/// <summary>
		/// available users
		/// </summary>
		[NonSerialized]
		private List<User> _AvailableUsers;

		/// <summary>
		/// available BankAccounts
		/// </summary>
		[NonSerialized]
		private Dictionary<User, List<BankAccount>> _AvailableBankAccounts;

		/// <summary>
		/// all tag names from database
		/// </summary>
		[NonSerialized]
		private List<Tag> _DatabaseTags;

		/// <summary>
		/// Id of logged user
		/// </summary>
		[NonSerialized]
		private int _UserId;

		/// <summary>
		/// The event's backing field is excluded so that subscribers such as the view are not
		/// written into the rules file.
		/// </summary>
		[field: NonSerialized]
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// Does nothing while no one has subscribed.
		/// </summary>
		protected void OnPropertyChanged(string PropertyName) {
			if (PropertyChanged == null) return;
			PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
		}

		/// <summary>
		/// Built from the APPDATA environment variable; if that variable is missing, Path.Combine
		/// throws, and both callers catch that inside their try blocks.
		/// </summary>
		private string RulesFolder {
			get { return Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "SybeTro"); }
		}

		private string RulesFile {
			get { return "ImportRules.cbin"; }
		}

		/// <summary>
		/// Builds a new dictionary on every read; both languages share the same keys, and a key
		/// that is missing throws KeyNotFoundException at the caller.
		/// </summary>
		public Dictionary<string, string> lngDict {
			get {
				if (UseEnglishTranslation)
					return new Dictionary<string, string>() {
						{"TxtDescription", "Description"},
						{"BtnAddRuleTooltip", "Add new rule"},
						{"BtnSaveRuleTooltip", "Save rule"},
						{"BtnDeleteRuleTooltip", "Delete rule"},
						{"BtnAddConditionTooltip", "Add new condition"},
						{"BtnSaveConditionTooltip", "Save condition"},
						{"BtnDeleteConditionTooltip", "Delete condition"},
						{"TxtConditionFieldName", "Field name"},
						{"TxtConditionOperator", "Operator"},
						{"TxtConditionValue", "Value"},
						{"GrpHeaderCommon", "Common"},
						{"GrpHeaderDataFields", "Changed data fields"},
						{"NullTextValue", "not set"},
						{"TxtDataFieldCategory", "Category:"},
						{"TxtDataFieldUser", "User:"},
						{"TxtDataFieldBankAccount", "Bank account:"},
						{"TxtDataFieldOffsetBankAccount", "Offset account:"},
						{"TxtDataFieldOffsetBooking", "Offset booking:"},
						{"TxtDataFieldKind", "Type of booking:"},
						{"TxtDataFieldTags", "Tags:"},
						{"GrpHeaderCondition", "Conditions"},
						{"BtnAddCondition", "New condition"},
						{"BtnDeleteCondition", "Delete Condition"},
						{"DeleteConditionQuestion", "Do you really want to delete this condition?"},
						{"DeleteRuleQuestion", "Do you really want to delete this rule?"},
						{"BtnAddRule", "New Rule"},
						{"BtnDeleteRule", "Delete Rule"},
						{"WindowClosingHint", "The changes haven't been saved yet. Do you want to save the rules before?"},
						{"BtnConditionOperatorTooltip", "Combine conditions with 'or'?"}
					};
				return new Dictionary<string, string>() {
						{"TxtDescription", "Beschreibung"},
						{"BtnAddRuleTooltip", "Neue Regel anlegen"},
						{"BtnSaveRuleTooltip", "Regel speichern"},
						{"BtnDeleteRuleTooltip", "Regel löschen"},
						{"BtnAddConditionTooltip", "Neue Bedingung erstellen"},
						{"BtnSaveConditionTooltip", "Bedingung speichern"},
						{"BtnDeleteConditionTooltip", "Bedingung löschen"},
						{"TxtConditionFieldName", "Feldname"},
						{"TxtConditionOperator", "Operator"},
						{"TxtConditionValue", "Wert"},
						{"GrpHeaderCommon", "Allgemein"},
						{"GrpHeaderDataFields", "veränderte Datenfelder"},
						{"NullTextValue", "nicht festgelegt"},
						{"TxtDataFieldCategory", "Kategorie:" },
						{"TxtDataFieldUser", "Benutzer:" },
						{"TxtDataFieldBankAccount", "Bankkonto:" },
						{"TxtDataFieldOffsetBankAccount", "Gegenkonto:" },
						{"TxtDataFieldOffsetBooking", "Umbuchung:" },
						{"TxtDataFieldKind", "Buchungstyp:" },
						{"TxtDataFieldTags", "Tags:" },
						{"GrpHeaderCondition", "Bedingungen"},
						{"BtnAddCondition", "Neue Bedingung"},
						{"BtnDeleteCondition", "Bedingung löschen"},
						{"DeleteConditionQuestion", "Möchten Sie diese Bedingung wirklich löschen?"},
						{"DeleteRuleQuestion", "Möchten Sie diese Regel wirklich löschen?"},
						{"BtnAddRule", "Neue Regel"},
						{"BtnDeleteRule", "Regel löschen"},
						{"WindowClosingHint", "Die Änderungen wurden noch nicht gespeichert. Möchten Sie die Regeln speichern?"},
						{"BtnConditionOperatorTooltip", "Bedingungen als 'Oder' verknüpfen?"}
					};
			}
		}

		/// <summary>
		/// Only used as the fallback user when AvailableBankAccounts has no selected user to go by.
		/// </summary>
		private int UserId {
			get { return _UserId; }
		}

		/// <summary>
		/// flag to use english translations or not
		/// </summary>
		public Boolean UseEnglishTranslation {
			get { return _UseEnglishTranslation; }
			// Condition fields and operators are fetched once in the constructor with the flag's
			// value at that time, so changing it later does not translate them.
			set {
				_UseEnglishTranslation = value;
				OnPropertyChanged("UseEnglishTranslation");
			}
		}

		/// <summary>
		/// Window title
		/// </summary>
		public string WindowTitle {
			get {
				if (UseEnglishTranslation)
					return "Import rules";
				return "Regeln für den Import";
			}
		}

		/// <summary>
		/// All import rules
		/// </summary>
		private ObservableCollection<Finanzmanager.Import.Rule.Model.Rule> _Rules = new ObservableCollection<Finanzmanager.Import.Rule.Model.Rule>();

		/// <summary>
		/// RestoreRules replaces the whole collection through this setter, which is why it raises a
		/// change notification.
		/// </summary>
		public ObservableCollection<Finanzmanager.Import.Rule.Model.Rule> Rules {
			get { return _Rules; }
			set {
				_Rules = value;
				OnPropertyChanged("Rules");
			}
		}

		/// <summary>
		/// Maps a rule's Guid to its GetCustomHashCode value as of the last successful pass in
		/// SaveRules; serialized together with the rules so the comparison still works after a
		/// restart.
		/// </summary>
		private Dictionary<Guid, double> _RuleHash = new Dictionary<Guid, double>();

		private Dictionary<Guid, double> RuleHash {
			get { return _RuleHash; }
		}

		/// <summary>
		/// Selected rule
		/// </summary>
		public Finanzmanager.Import.Rule.Model.Rule SelectedRule {
			get { return _SelectedRule; }
			// The field is set before clearing the condition, because the SelectedCondition setter
			// checks SelectedRule; then every derived property is announced so the bound editors
			// reread the new rule's data fields.
			set {
				_SelectedRule = value;
				SelectedCondition = null;
				OnPropertyChanged("SelectedRule");
				OnPropertyChanged("SelectedUser");
				OnPropertyChanged("SelectedCategory");
				OnPropertyChanged("SelectedBankAccount");
				OnPropertyChanged("SelectedBookingType");
				OnPropertyChanged("RuleTags");
				OnPropertyChanged("TagSource");
				OnPropertyChanged("SelectedOffsetBankAccount");
				OnPropertyChanged("IsRuleEditEnabled");

				// initialize the selected condition
				if (value != null && value.Conditions != null && value.Conditions.Count > 0)
					SelectedCondition = value.Conditions.First();
			}
		}

		/// <summary>
		/// Edit of rules is enabled / disabled
		/// -> depends on selected rule
		/// </summary>
		public bool IsRuleEditEnabled {
			get { return SelectedRule != null; }
		}

		/// <summary>
		/// Selected condition
		/// </summary>
		public Finanzmanager.Import.Rule.Model.Condition SelectedCondition {
			get { return _SelectedCondition; }
			// The handler is detached before anything else, so a condition that is no longer
			// selected stops driving the operator list.
			set {
				// remove handler from unselected condition
				if (_SelectedCondition != null)
					_SelectedCondition.PropertyChanged -= ConditionPropertyChanged;

				// if true, no new object was selected and nothing changed -> function call ends here
				if (value != null && SelectedCondition != null && SelectedCondition.Equals(value))
					return;

				// set selected condition if condition and parent rule are not null and if they belong together
				if (SelectedRule != null) {
					// A non-null condition is taken only if its Rule has the selected rule's Guid;
					// otherwise the previous selection stays, although the notifications below are
					// still raised.
					if (value != null) {
						if (value.Rule.Guid.Equals(SelectedRule.Guid)) _SelectedCondition = value;
					} else {
						_SelectedCondition = value;
					}

					OnPropertyChanged("SelectedCondition");
					OnPropertyChanged("IsConditionEditEnabled");
					OnPropertyChanged("AvailableConditionOperators");

					// add to newly selected condition
					if (_SelectedCondition != null)
						_SelectedCondition.PropertyChanged += ConditionPropertyChanged;
				}
			}
		}

		/// <summary>
		/// Condition fields that are available for conditions.
		/// </summary>
		public List<ConditionField> AvailableConditionFields {
			get { return _AvailableConditionFields; }
		}

		/// <summary>
		/// Condition operators that are available for conditions.
		/// </summary>
		public List<ConditionOperator> AvailableConditionOperators {
			// Filters by the field's value type: Date or Number fields get every operator except
			// Contains and NotContains, any other type gets only Equals, NotEquals, Contains and
			// NotContains. With no condition or no field the full list is returned. FindAll
			// creates a new list on each read.
			get {
				// return only operators that may be used with the field's value type
				if (SelectedCondition != null && SelectedCondition.Field != null) {
					if (SelectedCondition.Field.ValueType == ConditionField.EValueType.Date || SelectedCondition.Field.ValueType == ConditionField.EValueType.Number)
						return _AvailableConditionOperators.FindAll(lOperator => lOperator.Value != ConditionOperator.EOperator.Contains && lOperator.Value != ConditionOperator.EOperator.NotContains);
					return _AvailableConditionOperators.FindAll(lOperator => lOperator.Value == ConditionOperator.EOperator.Equals
						|| lOperator.Value == ConditionOperator.EOperator.Contains || lOperator.Value == ConditionOperator.EOperator.NotContains || lOperator.Value == ConditionOperator.EOperator.NotEquals);
				}
				return _AvailableConditionOperators;
			}
		}

		/// <summary>
		/// Condition properties are available / not available
		/// -> depends on selected condition
		/// </summary>
		public bool IsConditionEditEnabled {
			get { return SelectedCondition != null; }
		}

		/// <summary>
		/// all tags as list of strings
		/// </summary>
		public List<object> TagSource {
			get {
				// Merges database tag names with rule tags for a tag picker: database names come
				// first, then each rule tag not already in the list under a case-insensitive
				// compare. Example: database "Food", rule tags "food" and "Travel" gives "Food",
				// "Travel". Rule tags added earlier also count, so repeats across rules appear
				// once.
				List<object> tTags = new List<object>();

				// add tags from database
				if(_DatabaseTags != null)
					_DatabaseTags.ForEach((lTag) => {
						tTags.Add(lTag.Name);
					});

				// add tags from rules
				if(Rules != null)
					Rules.ToList().ForEach((lRule) => {
						if(lRule.DataFields != null && lRule.DataFields.Tags != null) {
							lRule.DataFields.Tags.ForEach((lTag) => {
								// check if tag already exist (from database)
								foreach(object tTag in tTags)
									if (tTag.ToString().Equals(lTag, StringComparison.InvariantCultureIgnoreCase))
										return;
								// The return inside the loop above leaves only the lambda for this
								// tag, so a match skips just this tag.
								tTags.Add(lTag);
							});
						}
					});


				return tTags;
			}
		}

		/// <summary>
		/// available booking types
		/// </summary>
		public List<KeyValuePair<string, string>> AvailableBookingTypes {
			// The key is what is stored in DataFields.Kind and stays German in both languages;
			// only the display value changes. A new list is created on each read.
			get {
				if (UseEnglishTranslation)
					return new List<KeyValuePair<string, string>>() {
						new KeyValuePair<string, string>("Einnahmen", "Revenue"),
						new KeyValuePair<string, string>("Ausgabe", "Expenditure")
					};
				return new List<KeyValuePair<string, string>>() {
					new KeyValuePair<string, string>("Einnahmen", "Einnahme"),
					new KeyValuePair<string, string>("Ausgabe", "Ausgabe")
				};
			}
		}

		/// <summary>
		/// available categories
		/// </summary>
		public List<Category> AvailableCategories {
			get { return _AvailableCategories; }
			set {
				_AvailableCategories = value;
				OnPropertyChanged("AvailableCategories");
			}
		}

		/// <summary>
		/// available users
		/// </summary>
		public List<User> AvailableUsers {
			get { return _AvailableUsers; }
			set {
				_AvailableUsers = value;
				OnPropertyChanged("AvailableUsers");
			}
		}

		/// <summary>
		/// available BankAccounts
		/// </summary>
		public List<BankAccount> AvailableBankAccounts {
			// Uses the selected user's accounts, else those of the logged-in user found by UserId
			// in AvailableUsers; returns null when there is no account dictionary, no such user or
			// no entry for that user. The lookup uses the dictionary's comparison of User objects,
			// so the user from AvailableUsers must match a key of the passed dictionary.
			get {
				if (_AvailableBankAccounts == null)
					return null;

				User tUser = null;
				if (SelectedUser != null) {
					tUser = SelectedUser;
				} else {
					tUser = AvailableUsers.Find(lUser => lUser.ID.Equals(UserId));
					if (tUser == null)
						return null;
				}

				if (!_AvailableBankAccounts.ContainsKey(tUser))
					return null;

				return _AvailableBankAccounts[tUser];
			}
		}

		/// <summary>
		/// selected category
		/// </summary>
		public Category SelectedCategory {
			// An ID of zero or below means "not set"; the setter writes -1 for null, so a cleared
			// category reads back as null.
			get {
				if (SelectedRule == null || SelectedRule.DataFields == null || SelectedRule.DataFields.Category <= 0)
					return null;

				if (AvailableCategories == null || AvailableCategories.Count <= 0)
					return null;

				return AvailableCategories.Find(lItem => lItem.ID.Equals(SelectedRule.DataFields.Category));
			}
			set {
				if (SelectedRule == null)
					return;

				if (SelectedRule.DataFields == null)
					SelectedRule.DataFields = new DataFields(SelectedRule);

				if(value == null)
					SelectedRule.DataFields.Category = -1;
				else
					SelectedRule.DataFields.Category = value.ID;

				OnPropertyChanged("SelectedCategory");
			}
		}

		/// <summary>
		/// selected user
		/// </summary>
		public User SelectedUser {
			// Same rule as the category: User IDs of zero or below mean no user, and the setter
			// stores -1 for null.
			get {
				if (SelectedRule == null || SelectedRule.DataFields == null || SelectedRule.DataFields.User <= 0)
					return null;

				if (AvailableUsers == null || AvailableUsers.Count <= 0)
					return null;

				return AvailableUsers.Find(lItem => lItem.ID.Equals(SelectedRule.DataFields.User));
			}
			// The bank account list depends on the user, so after a change the list is announced
			// and the selected account is cleared, which stores -1.
			set {
				if (SelectedRule == null)
					return;

				if (SelectedRule.DataFields == null)
					SelectedRule.DataFields = new DataFields(SelectedRule);

				if (value == null)
					SelectedRule.DataFields.User = -1;
				else
					SelectedRule.DataFields.User = value.ID;

				OnPropertyChanged("SelectedUser");
				OnPropertyChanged("AvailableBankAccounts");
				SelectedBankAccount = null;
			}
		}

		/// <summary>
		/// selected bank account
		/// </summary>
		public BankAccount SelectedBankAccount {
			// Looked up only in the account list of the selected or logged-in user; an ID stored
			// for another user's account reads back as null.
			get {
				if (SelectedRule == null || SelectedRule.DataFields == null || SelectedRule.DataFields.BankAccount <= 0)
					return null;

				if (AvailableBankAccounts == null || AvailableBankAccounts.Count <= 0)
					return null;

				return AvailableBankAccounts.Find(lItem => lItem.ID.Equals(SelectedRule.DataFields.BankAccount));
			}
			set {
				if (SelectedRule == null)
					return;

				if (SelectedRule.DataFields == null)
					SelectedRule.DataFields = new DataFields(SelectedRule);

				if (value == null)
					SelectedRule.DataFields.BankAccount = -1;
				else
					SelectedRule.DataFields.BankAccount = value.ID;

				OnPropertyChanged("SelectedBankAccount");
			}
		}

		/// <summary>
		/// selected offset bank account
		/// </summary>
		public BankAccount SelectedOffsetBankAccount {
			// Uses the same account list as SelectedBankAccount, so the offset account must also
			// belong to the selected or logged-in user.
			get {
				if (SelectedRule == null || SelectedRule.DataFields == null || SelectedRule.DataFields.OffsetBankAccount <= 0)
					return null;

				if (AvailableBankAccounts == null || AvailableBankAccounts.Count <= 0)
					return null;

				return AvailableBankAccounts.Find(lItem => lItem.ID.Equals(SelectedRule.DataFields.OffsetBankAccount));
			}
			set {
				if (SelectedRule == null)
					return;

				if (SelectedRule.DataFields == null)
					SelectedRule.DataFields = new DataFields(SelectedRule);

				if (value == null)
					SelectedRule.DataFields.OffsetBankAccount = -1;
				else
					SelectedRule.DataFields.OffsetBankAccount = value.ID;

				OnPropertyChanged("SelectedOffsetBankAccount");
			}
		}

		/// <summary>
		/// selected booking type
		/// </summary>
		public object SelectedBookingType {
			// Returns the pair from AvailableBookingTypes whose key equals Kind. If Kind matches
			// no key, Find returns a default pair with null key and value, boxed, not null.
			get {
				if (SelectedRule == null || SelectedRule.DataFields == null || string.IsNullOrEmpty(SelectedRule.DataFields.Kind))
					return null;

				return AvailableBookingTypes.Find(lItem => lItem.Key == SelectedRule.DataFields.Kind);
			}
			// Only a KeyValuePair<string, string> with a key is accepted and its key is stored;
			// any other value, including null, clears Kind to null.
			set {
				if (SelectedRule == null)
					return;

				if (SelectedRule.DataFields == null)
					SelectedRule.DataFields = new DataFields(SelectedRule);

				// set value
				if (value is KeyValuePair<string, string> && ((KeyValuePair<string, string>)value).Key != null)
					SelectedRule.DataFields.Kind = ((KeyValuePair<string, string>)value).Key.ToString();
				else
					SelectedRule.DataFields.Kind = null;
				OnPropertyChanged("SelectedBookingType");
			}
		}

		/// <summary>
		/// rule tags as list of strings
		/// </summary>
		public List<object> RuleTags {
			// Copies the rule's tag strings into a List<object> for the tag control; null when
			// there is no rule, data fields or tag list.
			get {
				if (SelectedRule == null || SelectedRule.DataFields == null || SelectedRule.DataFields.Tags == null)
					return null;

				List<object> tTags = new List<object>();
				SelectedRule.DataFields.Tags.ForEach((lTag) => {
					tTags.Add(lTag);
				});
				return tTags;
			}
			// Replaces the tag list with the string form of each item; null clears Tags. Example:
			// items "Food" and 3 are stored as "Food" and "3".
			set {
				if(SelectedRule == null)
					return;

				if(SelectedRule.DataFields == null)
					SelectedRule.DataFields = new DataFields(SelectedRule);

				if(value == null)
					SelectedRule.DataFields.Tags = null;
				else {
					List<string> tTags = new List<string>();
					value.ForEach((lTag) => {
						tTags.Add(lTag.ToString());
					});
					SelectedRule.DataFields.Tags = tTags;
				}

				OnPropertyChanged("RuleTags");
			}
		}

		#endregion

		/// <summary>
		/// Order matters: the language flag is set first because the condition lists and command
		/// labels below are built in that language, and the lookups are stored before the commands
		/// are created.
		/// </summary>
		public MainWindow(int UserId, List<Category> Categories, List<User> Users, Dictionary<User, List<BankAccount>> BankAccounts, List<Tag> Tags) {
			// German is used only when the UI culture's tag starts with "de": "de-AT" gives
			// German, "en-US" or "fr-FR" gives English.
			UseEnglishTranslation = !CultureInfo.CurrentUICulture.IetfLanguageTag.StartsWith("de");
			_UserId = UserId;
			_DatabaseTags = Tags;
			AvailableUsers = Users;
			AvailableCategories = Categories;
			_AvailableBankAccounts = BankAccounts;
			_AvailableConditionFields = Finanzmanager.Import.Rule.Model.Rule.GetConditionFields(UseEnglishTranslation);
			_AvailableConditionOperators = Finanzmanager.Import.Rule.Model.Rule.GetConditionOperators(UseEnglishTranslation);
			// Replaces Rules and the saved hashes with the file's content, if a file exists.
			RestoreRules();

			// create commands
			Commands.Add("BtnAddRule", new Command("BtnAddRule", lngDict["BtnAddRule"], new RelayCommand(CommandFired)));
			// All buttons share CommandFired; the delete and add-condition commands can run only
			// while a rule or condition is selected. The save button has an empty label.
			Commands.Add("BtnSaveRule", new Command("BtnSaveRule", "", new RelayCommand(CommandFired)));
			Commands.Add("BtnDeleteRule", new Command("BtnDeleteRule", lngDict["BtnDeleteRule"], new RelayCommand(CommandFired, o => SelectedRule != null)));
			Commands.Add("BtnAddCondition", new Command("BtnAddCondition", lngDict["BtnAddCondition"], new RelayCommand(CommandFired, o => SelectedRule != null)));
			Commands.Add("BtnDeleteCondition", new Command("BtnDeleteCondition", lngDict["BtnDeleteCondition"], new RelayCommand(CommandFired, o => SelectedCondition != null)));
			// The view has to pass the window's CancelEventArgs as the parameter, since
			// OnWindowClosing casts it.
			Commands.Add("WindowClosing", new Command("WindowClosing", "", new RelayCommand(OnWindowClosing)));

			// delete old rule file
			try {
				// Removes a file named ImportRules.bin from the rules folder; any failure is
				// ignored so construction goes on.
				string tOldFile = Path.Combine(RulesFolder, "ImportRules.bin");
				if (File.Exists(tOldFile))
					File.Delete(tOldFile);
			} catch (Exception) { }
		}

		/// <summary>
		/// Without lookups: bank accounts, category, user and database tags then all read as null
		/// or are skipped.
		/// </summary>
		public MainWindow(int UserId)
			: this(UserId, null, null, null, null) { }

		#region commands

		/// <summary>
		/// Dispatches on the parameter's string form, so the view must pass one of the command
		/// names; any other value does nothing.
		/// </summary>
		private void CommandFired(object o) {
			switch (o.ToString()) {
				case "BtnAddRule": CreateNewRule();
					break;
				case "BtnSaveRule": SaveRules();
					break;
				case "BtnDeleteRule": DeleteRule();
					break;
				case "BtnAddCondition": CreateNewCondition();
					break;
				case "BtnDeleteCondition": DeleteCondition();
					break;
			}
		}

		/// <summary>
		/// Only a change of the condition's Field matters: the operator list is refreshed, and an
		/// operator no longer in it is cleared. Example: a text field with Contains switched to a
		/// Number field leaves the operator null.
		/// </summary>
		private void ConditionPropertyChanged(Object o, PropertyChangedEventArgs e) {
			if (e.PropertyName == "Field") {
				OnPropertyChanged("AvailableConditionOperators");
				if (SelectedCondition != null && SelectedCondition.Operator != null) {
					if (AvailableConditionOperators.Contains(SelectedCondition.Operator) == false)
						SelectedCondition.Operator = null;
				}
			}
		}

		/// <summary>
		/// A rule counts as unsaved when its Guid has no saved hash or its current hash differs
		/// from the saved one. The user is asked only in that case; "No" lets the window close
		/// without saving.
		/// </summary>
		private void OnWindowClosing(object o) {
			// get diff to changed rules <--> save changes
			bool tUnsavedChanges = false;
			if (Rules.Count > 0) {
				foreach (Finanzmanager.Import.Rule.Model.Rule tRule in Rules) {
					if (RuleHash.ContainsKey(tRule.Guid) == false) {
						tUnsavedChanges = true;
						break;
					} else {
						if (RuleHash[tRule.Guid].Equals(tRule.GetCustomHashCode()) == false) {
							tUnsavedChanges = true;
							break;
						}
					}
				}
			}

			// save changes?
			if (tUnsavedChanges && MessageBox.Show(lngDict["WindowClosingHint"], null, MessageBoxButton.YesNo) == MessageBoxResult.Yes) {
				// all rules valid?
				foreach (Finanzmanager.Import.Rule.Model.Rule tRule in Rules) {
					// If any rule is invalid the closing is cancelled and the window stays open;
					// no message is shown here.
					if (tRule.IsValid == false) {
						((System.ComponentModel.CancelEventArgs)o).Cancel = true;
						return;
					}
				}

				// save rules
				SaveRules();
			}
		}

		/// <summary>
		/// The new rule is appended, then selected through SelectedRule so the editors and its
		/// first condition are refreshed.
		/// </summary>
		private void CreateNewRule() {
			Rules.Add(new Finanzmanager.Import.Rule.Model.Rule(UseEnglishTranslation) {
				Name = UseEnglishTranslation ? "New rule" : "Neue Regel"
			});
			SelectedRule = Rules.Last();
		}

		private void DeleteRule() {
			// Asks for confirmation first; the rule is removed only on "Yes".
			if (MessageBox.Show(lngDict["DeleteRuleQuestion"], WindowTitle, MessageBoxButton.YesNo) == MessageBoxResult.Yes) {
				if (SelectedRule != null)
					Rules.Remove(SelectedRule);
			}
		}

		/// <summary>
		/// Clears the selection before adding, then selects the new condition, which is created for
		/// SelectedRule so the Guid check in the setter can accept it.
		/// </summary>
		private void CreateNewCondition() {
			if (SelectedRule != null) {
				if (SelectedCondition != null)
					SelectedCondition = null;
				SelectedRule.Conditions.Add(new Finanzmanager.Import.Rule.Model.Condition(SelectedRule));
				SelectedCondition = SelectedRule.Conditions.Last();
			}
		}

		private void DeleteCondition() {
			// Removes the selected condition from the selected rule after confirmation.
			if (MessageBox.Show(lngDict["DeleteConditionQuestion"], WindowTitle, MessageBoxButton.YesNo) == MessageBoxResult.Yes) {
				if (SelectedRule != null)
					SelectedRule.Conditions.Remove(SelectedCondition);
			}
		}

		/// <summary>
		/// Without a file the method returns and the rule list stays empty. Any error, including a
		/// type rejected by the binder, is shown as a warning and the current rules are kept.
		/// </summary>
		private void RestoreRules() {
			try {
				string tRulesFile = Path.Combine(RulesFolder, RulesFile);

				if (!File.Exists(tRulesFile))
					return;

				FileStream tFS = new FileStream(tRulesFile, FileMode.Open, FileAccess.Read);
				BinaryFormatter tBF = new BinaryFormatter();
				// Every type named in the file must pass RulesBinder before it is created.
				tBF.Binder = new RulesBinder();
				// The deserialized object is a second MainWindow whose constructor did not run;
				// only its rule list and hash table are used.
				MainWindow tData = (MainWindow)tBF.Deserialize(tFS);
				Rules = tData.Rules;
				_RuleHash = tData.RuleHash;
				tFS.Close();
			} catch (Exception e) {
				MessageBox.Show("An error occurred while loading the rules!" + e.Message, null, MessageBoxButton.OK, MessageBoxImage.Warning);
			}
		}

		/// <summary>
		/// Every rule is validated in order, and its hash is stored as soon as it passes. The first
		/// invalid rule shows a message with its name and stops before anything is written, while
		/// the rules checked before it keep their new hashes.
		/// </summary>
		private void SaveRules() {
			try {
				// check validity and set intern hash
				if (Rules.Count > 0) {
					foreach (Finanzmanager.Import.Rule.Model.Rule tRule in Rules) {
						if (tRule.IsValid == false) {
							MessageBox.Show(UseEnglishTranslation
									? string.Format("Rule [{0}] is not valid! All condition fields are set and at least one ''Data field'' will be changed?", tRule.Name)
									: string.Format("Regel [{0}] ist nicht gültig. Sind alle Felder der Bedingung ausgefüllt und wird mindestens ein Datenfeld geändert?", tRule.Name),
								null, MessageBoxButton.OK, MessageBoxImage.Warning);
							return;
						}
						if (RuleHash.ContainsKey(tRule.Guid) == false)
							RuleHash.Add(tRule.Guid, 0);
						// The hash is stored only after the validity check, so closing the window
						// reports no changes until the next edit.
						RuleHash[tRule.Guid] = tRule.GetCustomHashCode();
					}
				}

				// save
				FileStream tFS = new FileStream(Path.Combine(RulesFolder, RulesFile), FileMode.OpenOrCreate);
				BinaryFormatter tBF = new BinaryFormatter();
				// Serializes this whole instance; only the rules, the hash table and the language
				// flag are written, as every other field is NonSerialized.
				tBF.Serialize(tFS, this);
				tFS.Close();
			} catch (Exception e) {
				MessageBox.Show("An error occurred while saving the rules!" + e.Message, null, MessageBoxButton.OK, MessageBoxImage.Warning);
			}
		}
		#endregion

		/// <summary>
		/// limits the types that may be read from the rules file
		/// </summary>
		private sealed class RulesBinder : SerializationBinder {
			/// <summary>
			/// Framework assemblies whose types may appear in the rules file.
			/// </summary>
			private static readonly string[] AllowedAssemblies = { "mscorlib", "System", "System.Core" };

			private static readonly Type[] AllowedFrameworkTypes = {
				typeof(string), typeof(decimal), typeof(Guid), typeof(DateTime), typeof(DateTimeOffset), typeof(TimeSpan), typeof(Nullable<>)
			};

			private static readonly string[] AllowedFrameworkNamespaces = { "System.Collections.Generic", "System.Collections.ObjectModel" };

			/// <summary>
			/// Resolves the type from its name and assembly name; a type that cannot be found or is
			/// not allowed throws SerializationException and stops the whole read.
			/// </summary>
			public override Type BindToType(string assemblyName, string typeName) {
				Type tType = Type.GetType(string.Format("{0}, {1}", typeName, assemblyName));
				if (tType == null || !IsAllowed(tType))
					throw new SerializationException("Type not allowed: " + typeName);
				return tType;
			}

			/// <summary>
			/// Array types are judged by their element type, and delegates are always refused. A
			/// framework type needs an allowed assembly, and its generic definition must be
			/// primitive, an enum, one of the listed types or from a listed namespace; generic
			/// arguments are then checked recursively. Example: Dictionary&lt;Guid, double&gt;
			/// passes, since the definition lies in System.Collections.Generic, Guid is listed and
			/// double is primitive.
			/// </summary>
			private static bool IsAllowed(Type type) {
				if (type.HasElementType)
					return IsAllowed(type.GetElementType());
				if (typeof(Delegate).IsAssignableFrom(type))
					return false;
				string tAssembly = type.Assembly.GetName().Name;
				// Types from assemblies whose name begins with "Finanzmanager." skip the framework
				// checks; only their generic arguments are checked below.
				if (!tAssembly.StartsWith("Finanzmanager.")) {
					if (Array.IndexOf(AllowedAssemblies, tAssembly) < 0)
						return false;
					// The generic definition is compared so that a closed type such as
					// Nullable<int> matches the open entry Nullable<> in the list.
					Type tDefinition = type.IsGenericType ? type.GetGenericTypeDefinition() : type;
					if (!tDefinition.IsPrimitive && !tDefinition.IsEnum
						&& Array.IndexOf(AllowedFrameworkTypes, tDefinition) < 0
						&& Array.IndexOf(AllowedFrameworkNamespaces, tDefinition.Namespace) < 0)
						return false;
				}
				// Also covers framework generics that carry application types, such as
				// ObservableCollection<Rule>, whose argument is checked separately.
				return type.GetGenericArguments().All(IsAllowed);
			}
		}
	}

}
