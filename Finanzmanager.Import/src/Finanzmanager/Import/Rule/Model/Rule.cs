/*
 * Defines the data model of an import rule: a Rule holds an observable list of conditions joined
 * by And or Or, plus one DataFields object giving the booking values to apply when the rule
 * matches. ConditionField and ConditionOperator describe what a condition tests and how, and Rule
 * builds their fixed, translated choice lists. Validity is passed upward: changes to DataFields
 * properties and to the condition list raise IsValid on the owning Rule, which recomputes it on
 * each read. IsMatch reads booking properties by reflection through each condition's FieldName.
 * Each class also offers a GetCustomHashCode that depends on content and is built from character
 * codes times 2009.
 */
using Finanzmanager.Model;
using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.Serialization;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Reflection;

namespace Finanzmanager.Import.Rule.Model
{
    /// <summary>
    /// Representes a field within the booking modal that can be specified by a rule
    /// </summary>
    [Serializable]
    public class ConditionField : INotifyPropertyChanged
    {
        #region Implementation of INotifyPropertyChanged
        /// <summary>
        /// Keeps subscribers out of the serialized object graph, so a deserialized instance starts
        /// with no handlers attached.
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        private void OnPropertyChanged (string Name)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (Name));
        }
        #endregion

        #region Definitions
        public enum EValueType
        {
            String,
            Number,
            Date
        }
        #endregion

        #region Properties
        public string DisplayName
        {
            get { return _DisplayName; }
            set { _DisplayName = value; OnPropertyChanged ("DisplayName"); }
        }

        /// <summary>
        /// Must match the name of a public Booking property, since Rule.IsMatch looks the property
        /// up by this string.
        /// </summary>
        public string FieldName
        {
            get { return _FieldName; }
            set { _FieldName = value; OnPropertyChanged ("FieldName"); }
        }

        /// <summary>
        /// Raises no change notification; the value is set once when GetConditionFields builds the
        /// list.
        /// </summary>
        public EValueType ValueType
        {
            get; set;
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Equality depends on FieldName alone, so the German and the English entry for the same
        /// field compare equal.
        /// </summary>
        public override bool Equals (object obj)
        {
            if ((obj is ConditionField) == false || obj == null) return false;
            return ((ConditionField)obj).FieldName.Equals (this.FieldName);
        }

        /// <summary>
        /// Uses only FieldName, which keeps it consistent with Equals. For "Date" the character
        /// codes add up to 68+97+116+101 = 382, and 382 * 2009 = 767438.
        /// </summary>
        public override int GetHashCode ()
        {
            int Hash = 0;
            foreach (var lChar in this.FieldName)
                Hash += lChar * 2009;
            return Hash;
        }

        internal bool IsValid ()
        {
            if (string.IsNullOrEmpty (DisplayName)) return false;
            if (string.IsNullOrEmpty (FieldName)) return false;
            return true;
        }

        /// <summary>
        /// Unlike GetHashCode it also covers DisplayName, so the result changes with the language.
        /// Because it is a plain sum, any rearrangement of the same characters gives the same
        /// value.
        /// </summary>
        internal double GetCustomHashCode()
        {
            double Hash = 0;
            foreach(var lChar in string.Format("{0}{1}", this.DisplayName, this.FieldName))
                Hash += lChar * 2009;
            return Hash;
        }
        #endregion

        #region Member
        private string _DisplayName = string.Empty;
        private string _FieldName = string.Empty;
        #endregion
    }

    /// <summary>
    /// Represents an operator that can be used to evaluate a condition
    /// </summary>
    [Serializable]
    public class ConditionOperator : INotifyPropertyChanged
    {
        #region Implementation of INotifyPropertyChanged
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        private void OnPropertyChanged (string Name)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (Name));
        }
        #endregion

        #region Definitions
        public enum EOperator
        {
            Equals,
            Greater,
            Lower,
            GreaterThanEqual,
            LowerThanEqual,
            Contains,
            NotContains,
            NotEquals
        }

        #endregion

        #region Properties
        public string DisplayName
        {
            get; set;
        } = string.Empty;

        public EOperator Value
        {
            get { return _Value; }
            set { _Value = value; OnPropertyChanged ("Value"); }
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Equality depends on the enum value alone, so the display text and the language play no
        /// part.
        /// </summary>
        public override bool Equals (object obj)
        {
            if ((obj is ConditionOperator) == false || obj == null) return false;
            return ((ConditionOperator)obj).Value == this.Value;
        }

        public override int GetHashCode ()
        {
            int Hash = 0;
            foreach (var lChar in this.Value.ToString ())
                Hash += lChar * 2009;
            return Hash;
        }

        /// <summary>
        /// Gives the operator symbol padded with spaces for joining into condition text; values
        /// outside the enum give a single space.
        /// </summary>
        public override string ToString ()
        {
            switch (this.Value)
            {
                case EOperator.Contains:
                    return " ⊂ ";
                case EOperator.NotContains:
                    return " ⊄ ";
                case EOperator.Equals:
                    return " = ";
                case EOperator.NotEquals:
                    return " != ";
                case EOperator.Greater:
                    return " > ";
                case EOperator.GreaterThanEqual:
                    return " >= ";
                case EOperator.Lower:
                    return " < ";
                case EOperator.LowerThanEqual:
                    return " <= ";
                default:
                    return " ";
            }
        }

        internal double GetCustomHashCode ()
        {
            double Hash = 0;
            foreach (var lChar in string.Format("{0}{1}",this.DisplayName, this.Value.ToString ()))
                Hash += lChar * 2009;
            return Hash;
        }

        #endregion

        #region Member
        /// <summary>
        /// Contains is the default for a new operator, but the Rule constructor overrides it with
        /// the first list entry, Equals.
        /// </summary>
        private EOperator _Value = EOperator.Contains;
        #endregion
    }

    /// <summary>
    /// Represents a collection of booking data fields that are used as consequence when the condition is specified
    /// </summary>
    [Serializable]
    public class DataFields : INotifyPropertyChanged
    {
        #region Implementation of INotifyPropertyChanged
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Also raises IsValid on the owning Rule, because Rule.IsValid depends on
        /// DataFields.isValid and bound validity would otherwise not update.
        /// </summary>
        private void OnPropertyChanged (string Name)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (Name));
            if (this.Rule != null)
                this.Rule.OnPropertyChanged ("IsValid");
        }
        #endregion

        #region Properties
        /// <summary>
        /// Replaced by a new Guid in the constructor, so each instance gets its own identity for
        /// Equals and GetHashCode.
        /// </summary>
        internal Guid Guid { get; } = Guid.Empty;

        public string Kind
        {
            get { return _Kind; }
            set { _Kind = value; OnPropertyChanged ("Kind"); }
        }

        public bool IsOffsetBooking
        {
            get { return _IsOffsetBooking; }
            set { _IsOffsetBooking = value; OnPropertyChanged ("IsOffsetBooking"); }
        }

        public int BankAccount
        {
            get { return _BankAccount; }
            set { _BankAccount = value; OnPropertyChanged ("BankAccount"); }
        }

        public int OffsetBankAccount
        {
            get { return _OffsetBankAccount; }
            set { _OffsetBankAccount = value; OnPropertyChanged ("OffsetBankAccount"); }
        }

        public int User
        {
            get { return _User; }
            set { _User = value; OnPropertyChanged ("User"); }
        }

        public int Category
        {
            get { return _Category; }
            set { _Category = value; OnPropertyChanged ("Category"); }
        }

        /// <summary>
        /// Back reference to the owning rule, fixed at construction and used only to pass on
        /// validity changes.
        /// </summary>
        public Rule Rule { get; } = null;

        public List<string> Tags
        {
            get { return _Tags; }
            set { _Tags = value; OnPropertyChanged ("Tags"); }
        }
        #endregion

        #region Member
        /// <summary>
        /// A value of -1 marks a field as unset; isValid and GetCustomHashCode treat only values
        /// above zero as set.
        /// </summary>
        private int _User = -1;
        private int _Category = -1;
        private int _BankAccount = -1;
        private List<string> _Tags = null;
        private string _Kind = string.Empty;
        private bool _IsOffsetBooking = false;
        private int _OffsetBankAccount = -1;
        #endregion

        #region Constructor
        public DataFields (Rule Rule)
        {
            this.Guid = Guid.NewGuid ();
            this.Rule = Rule;
        }
        #endregion

        #region Core
        /// <summary>
        /// Valid when at least one field is set, with one extra check for offset bookings that have
        /// an offset account. Examples: Bank 3, Offset 3, offset flag on gives false because the
        /// accounts are equal. Bank 0, Offset 5, flag on gives false because no bank account is
        /// set. Bank 3, Offset -1, flag on gives true. All fields unset and flag off gives false.
        /// </summary>
        internal bool isValid ()
        {
            if (this.BankAccount > 0 || this.OffsetBankAccount > 0)
            {
                if (this.IsOffsetBooking)
                {
                    if (this.OffsetBankAccount > 0)
                    {
                        if (this.OffsetBankAccount.Equals (this.BankAccount) || this.BankAccount <= 0)
                            return false;

                        return true;
                    }
                }

                return true;
            }
            else if (this.User > 0)
                return true;
            else if (this.Category > 0)
                return true;
            else if (this.Kind != null && string.IsNullOrEmpty (this.Kind) == false)
                return true;
            else if (this.Tags != null && this.Tags.Count > 0)
                return true;
            else if (this.IsOffsetBooking)
                return true;

            return false;
        }

        /// <summary>
        /// Sums the content, so two instances holding the same values give the same result even
        /// though Equals tells them apart by Guid.
        /// </summary>
        internal double GetCustomHashCode()
        {
            double Hash = 0;
            if (this.BankAccount > 0)
                Hash += this.BankAccount;
            if (this.OffsetBankAccount > 0)
                Hash += this.OffsetBankAccount;
            if (this.User > 0)
                Hash += this.User;
            if (this.Category > 0)
                Hash += this.Category;
            // Adds 1 or 2, so the flag always counts. Example: Bank 4, Category 2, flag off, no
            // kind or tags gives 4 + 2 + 2 = 8.
            Hash += Convert.ToDouble(this.IsOffsetBooking ? 1 : 2);

            if(this.Kind != null && string.IsNullOrEmpty (this.Kind) == false)
            {
                foreach(var lChar in this.Kind)
                    Hash += lChar * 2009;
            }

            if(this.Tags != null && this.Tags.Count > 0)
            {
                this.Tags.ForEach (lTag =>
                {
                    foreach (var lChar in lTag)
                        Hash += lChar * 2009;
                });
            }

            return Hash;
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Identity equality: two DataFields objects with identical values are still unequal unless
        /// they share the Guid.
        /// </summary>
        public override bool Equals (object obj)
        {
            if ((obj is DataFields) == false || obj == null) return false;
            return ((DataFields)obj).Guid.Equals (this.Guid);
        }

        public override int GetHashCode ()
        {
            int Hash = 0;
            foreach (var lChar in this.Guid.ToString ())
                Hash += lChar * 2009;
            return Hash;
        }
        #endregion

    }

    /// <summary>
    /// Containes a collection of conditions & an collection of data fields to set for an booking, on evaluation of the conditions
    /// </summary>
    [Serializable]
    public class Rule : INotifyPropertyChanged
    {
        #region Definitions 
        public enum EConditionsOperator
        {
            And,
            Or
        }
        #endregion

        #region Implementation of INotifyPropertyChanged
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        internal void OnPropertyChanged (string Name)
        {
            PropertyChanged?.Invoke (this, new PropertyChangedEventArgs (Name));
        }
        #endregion

        #region Properties
        internal Guid Guid { get; } = Guid.Empty;
        internal bool UseEnglishTranslation { get; } = false;

        public string Name
        {
            get { return _Name; }
            // Also raises IsValid, because an empty name makes the rule invalid.
            set { _Name = value; OnPropertyChanged ("Name"); OnPropertyChanged ("IsValid"); }
        }

        public string Description
        {
            get { return _Description; }
            set { _Description = value; OnPropertyChanged ("Description"); }
        }

        public DataFields DataFields
        {
            get { return _DataFields; }
            // Whatever is assigned here keeps the Rule reference it was built with, and validity
            // changes go to that rule.
            set 
            { _DataFields = value; OnPropertyChanged ("DataFields"); OnPropertyChanged ("IsValid"); }
        }

        public ObservableCollection<Condition> Conditions
        {
            get { return _Conditions; }
            // Moves the change subscription from the old collection to the new one, so only the
            // current collection updates Conditions and IsValid, and a discarded collection no
            // longer raises events on this rule.
            set
            {
                if(this._Conditions != null)
                    Conditions.CollectionChanged -= new NotifyCollectionChangedEventHandler (OnConditionsChanged);
                _Conditions = value;
                if (this._Conditions != null)
                    Conditions.CollectionChanged += new NotifyCollectionChangedEventHandler (OnConditionsChanged);

                OnPropertyChanged ("Conditions");
            }
        }

        /// <summary>
        /// Has no backing field; it is recomputed on each read, and the change notifications are
        /// raised by hand wherever an input changes.
        /// </summary>
        public bool IsValid
        {
            get { return VerifyValidState (); }
        }

        public EConditionsOperator ConditionsOperator
        {
            get { return _ConditionsOperator; }
            // Assigning the current value flips it instead. From And, setting And gives Or and
            // setting Or gives Or. Conditions is also raised so views that display the joining
            // operator refresh.
            set { _ConditionsOperator = _ConditionsOperator == value ? (value == EConditionsOperator.And ? EConditionsOperator.Or : EConditionsOperator.And) : value; OnPropertyChanged ("ConditionsOperator"); OnPropertyChanged ("Conditions"); }
        }
        #endregion

        #region Member
        private string _Name = string.Empty;
        private string _Description = string.Empty;
        /// <summary>
        /// Starts as And, the first enum member.
        /// </summary>
        private EConditionsOperator _ConditionsOperator;
        private DataFields _DataFields;
        private ObservableCollection<Condition> _Conditions;
        #endregion

        #region Constructor
        /// <summary>
        /// A new rule gets its own DataFields and one starter condition that uses the first field
        /// (Category) and the first operator (Equals).
        /// </summary>
        public Rule (bool UseEnglishTranslation)
        {
            this.Guid = Guid.NewGuid ();
            this.UseEnglishTranslation = UseEnglishTranslation;
            this.DataFields = new DataFields (this);
            Conditions = new ObservableCollection<Condition>() { new Condition(this) { Field = GetConditionFields (UseEnglishTranslation).First(), Operator = GetConditionOperators (UseEnglishTranslation).First() } };
        }
        #endregion

        #region Core
        /// <summary>
        /// A rule is valid when it has a name, at least one condition, each condition is valid, and
        /// its DataFields, if present, pass isValid. A null DataFields counts as valid.
        /// </summary>
        private bool VerifyValidState ()
        {
            if (string.IsNullOrEmpty (this.Name))
                return false;

            if (this.Conditions == null || this.Conditions.Count <= 0)
                return false;

            foreach (var lCondition in this.Conditions)
            {
                if (lCondition.IsValid () == false)
                    return false;
            }

            if (this.DataFields != null)
            {
                var Result = this.DataFields != null ? this.DataFields.isValid () : true;
                return Result;
            }

            return true;
        }

        private void OnConditionsChanged (object o, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            OnPropertyChanged ("Conditions");
            OnPropertyChanged ("IsValid");
        }

        /// <summary>
        /// Deserialization fills _Conditions directly and skips the setter's subscription, so it is
        /// restored here; without it, condition edits after loading would not refresh IsValid.
        /// </summary>
        [OnDeserialized]
        protected void OnDeserialized (StreamingContext context)
        {
            if (this._Conditions != null)
                Conditions.CollectionChanged += new NotifyCollectionChangedEventHandler (OnConditionsChanged);
        }

        /// <summary>
        /// With And, any condition that lacks a value, names an unknown property, meets a null
        /// property or does not match ends the check with false. With Or, such a condition is
        /// skipped and the first match returns true. Example: Or over [no match, match] gives true
        /// at the second. And over conditions that all match finishes the loop.
        /// </summary>
        public bool IsMatch (Booking Booking)
        {
            if (IsValid == false) return false;
            if (this.Conditions == null || this.Conditions.Count <= 0) return false;

            foreach (var lCondition in Conditions)
            {
                if (lCondition.Value == null)
                {
                    if (ConditionsOperator == EConditionsOperator.And)
                        return false;
                    continue;
                }
                
                // FieldName is resolved against the runtime type of the booking, for example
                // "AmountWithSign" for the amount field.
                PropertyInfo PropertyInfo = Booking.GetType ().GetProperty (lCondition.Field.FieldName);
                if (PropertyInfo == null)
                {
                    if (ConditionsOperator == EConditionsOperator.And)
                        return false;
                    continue;
                }


                var PropertyValue = PropertyInfo.GetValue (Booking, null);

                if (PropertyValue == null)
                {
                    if (ConditionsOperator == EConditionsOperator.And)
                        return false;
                    continue;
                }


                if (lCondition.IsMatch (PropertyValue) == false)
                {
                    if (ConditionsOperator == EConditionsOperator.And)
                        return false;
                    continue;
                }
                else
                {
                    if (ConditionsOperator == EConditionsOperator.Or)
                        return true;
                }
            }

            // Reached only when the loop did not return: under And every condition matched, and
            // under Or none did.
            return ConditionsOperator == EConditionsOperator.And;
        }

        /// <summary>
        /// The order matters, because the Rule constructor takes the first entry as the default
        /// operator.
        /// </summary>
        internal static List<ConditionOperator> GetConditionOperators (bool UseEnglishTranslation)
        {
            return new List<ConditionOperator> ()
            {
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Equal" : "Gleich", Value = ConditionOperator.EOperator.Equals },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Greater" : "Größer" , Value = ConditionOperator.EOperator.Greater },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Lower" : "Kleiner", Value = ConditionOperator.EOperator.Lower },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Greater than equal" : "Größer gleich", Value = ConditionOperator.EOperator.GreaterThanEqual },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Lower than equal" : "Kleiner gleich", Value = ConditionOperator.EOperator.LowerThanEqual },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Contains" : "Beinhaltet", Value = ConditionOperator.EOperator.Contains },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Not equals" : "Nicht gleich", Value = ConditionOperator.EOperator.NotEquals },
                new ConditionOperator() { DisplayName = UseEnglishTranslation ? "Not contains" : "Beinhaltet nicht", Value = ConditionOperator.EOperator.NotContains }
            };
        }

        /// <summary>
        /// Each FieldName must name a Booking property for IsMatch to find it; the amount entry
        /// points to AmountWithSign. The first entry is the default field of a new rule.
        /// </summary>
        internal static List<ConditionField> GetConditionFields (bool UseEnglishTranslation)
        {
            return new List<ConditionField> ()
            {
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Category" : "Kategorie", FieldName = "Category", ValueType = ConditionField.EValueType.String },
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Bankaccount" : "Bankkonto" , FieldName = "BankAccount" , ValueType = ConditionField.EValueType.String },
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Purpose" : "Verwendungszweck", FieldName = "Purpose", ValueType = ConditionField.EValueType.String },
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Notice" : "Notiz", FieldName = "Notice", ValueType = ConditionField.EValueType.String },
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Date" : "Datum", FieldName = "Date", ValueType = ConditionField.EValueType.Date },
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Amount" : "Betrag", FieldName = "AmountWithSign", ValueType = ConditionField.EValueType.Number },
                new ConditionField() { DisplayName = UseEnglishTranslation ? "Meta data" : "Metadaten", FieldName = "MetaData", ValueType = ConditionField.EValueType.String },
            };
        }

        /// <summary>
        /// Needs Conditions to be non-null. Adds the character sum of name and description to the
        /// content sums of DataFields and of each condition, so rules with equal content give equal
        /// values.
        /// </summary>
        internal double GetCustomHashCode ()
        {
            double Hash = 0;
            foreach (var lChar in string.Format ("{0}{1}", this.Name, this.Description))
                Hash += lChar * 2009;

            Hash += Convert.ToDouble (this.DataFields != null ? this.DataFields.GetCustomHashCode () : 0);
            this.Conditions.ToList ().ForEach (lCondition =>
            {
                Hash += lCondition.GetCustomHashCode ();
            });

            return Hash;
        }
        #endregion

        #region System.Object
        public override string ToString ()
        {
            // A null name falls back to the type name; an empty name gives an empty string.
            if (this.Name == null) return base.ToString ();
            return Name;
        }
        #endregion

    }
}
