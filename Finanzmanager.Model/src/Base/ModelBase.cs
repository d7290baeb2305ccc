using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;

namespace Finanzmanager.Model.Base
{
    /// <summary>
    /// Base for all model classes: change tracking, identity by ID or Guid, and cached hashes over
    /// property values.
    /// </summary>
    public class ModelBase : INotifyPropertyChanged
    {
        #region "Member"

        private List<string> _ChangedProperties = new List<string>();
        private Guid _Guid = Guid.NewGuid();
        private int _ID;

        protected bool _OnInitialize;
        private Dictionary<string, double> _CustomHashCodes = new Dictionary<string, double>();

        #endregion

        protected const string Kind_Revenue = "Einnahmen";
        protected const string Kind_Expenditure = "Ausgabe";

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Every property setter comes here.
        /// </summary>
        protected void OnPropertyChanged(string PropertyName)
        {
           // A value changed, so every cached value hash that covers this property is dropped
           // before anything else.
           RemoveCustomHashcode(PropertyName);
            // During copying or refreshing, changes are not recorded, so the object does not count
            // as edited.
            if (!_OnInitialize)
                if (!ChangedProperties.Contains(PropertyName))
                    ChangedProperties.Add(PropertyName);

            // An empty name is still recorded in the change list, but no event is raised for it.
            if (string.IsNullOrEmpty(PropertyName)) return;
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
        }

        #region "Properties"

        /// <summary>
        /// Identifiziert einen Busness Unique Objekt.
        /// </summary>
        public int ID
        {
            get => _ID;
            set
            {
                _ID = value;
                OnPropertyChanged(nameof(ID));
            }
        }


        /// <summary>
        /// Die Property gibt wenn True an, dass die Werte verändert wurde. Wird Sie auf False gesetzt, so
        /// werden keine Veränderten Eigenschaften des Objektes mehr gespeichert.
        /// </summary>
        public bool IsChanged
        {
            // An object counts as changed as long as any property name is recorded.
            get { return _ChangedProperties.Count > 0; }
            set
            {
                // Only false has an effect: it clears the list; setting true does nothing.
                if (!value)
                    ChangedProperties.Clear();
            }
        }
        /// <summary>
        /// Liefert alle bisher bearbeitete Properties.
        /// </summary>
        protected List<string> ChangedProperties
        {
            get
            {
                if (_ChangedProperties == null)
                    _ChangedProperties = new List<string>();

                return _ChangedProperties;
            }
        }

        /// <summary>
        /// Zu Identifizierung des Business Unique-Kombination
        /// Type = " & GetType().FullName & ";ID = " & ID
        /// </summary>
        public string UniqueKey => $"{GetType().FullName};ID={ID}";

        /// <summary>
        /// GUID zur Identifizierung einmaliger Objekte im lokalen Zustand.
        /// </summary>
        public Guid Guid => _Guid;

        #endregion

        #region "Methodes"

        /// <summary>
        /// Vergleicht sich selber mit einem anderem Objekt
        /// </summary>
        /// <param name="CompareObj"></param>
        public virtual bool Equals(ModelBase CompareObj)
        {
            // Two objects are equal when their IDs match; only when both have ID 0 do they compare
            // by Guid, so two unsaved objects are never equal unless they share a Guid.
            if (CompareObj == null) return false;
            if (ReferenceEquals(this, CompareObj)) return true;

            if (CompareObj.ID == 0 && this.ID == 0)
                return CompareObj.Guid == this.Guid;
            else
                return CompareObj.ID == this.ID;
        }
        /// <summary>
        /// Vergleicht sich selber mit einem anderem Objekt
        /// </summary>
        /// <param name="CompareObj"></param>
        public override bool Equals(object CompareObj)
        {
            ModelBase V2 = CompareObj as ModelBase;
            return ((V2 != null) && Equals(V2));
        }

        /// <summary>
        /// Liefert einen Hashcode auf Grundlage des Typs und der ID bzw. der Guid dieses Objektes.
        /// </summary>
        public override System.Int32 GetHashCode()
        {
             int tmpHashCode = 0;
             // Uses the Guid while ID is 0, matching Equals; once an ID is assigned the hash
             // changes, so the object must not sit in a hash set across that change.
             string tmpKey = GetType().FullName + ";ID=" + (this.ID == 0 ? Guid.ToString() : ID.ToString());

            // Each character adds its code times 2013, so the sum does not depend on character
            // order.
            for (int i = 0; i < tmpKey.Length; i++)
                tmpHashCode += tmpKey[i] * 2013;

            return tmpHashCode;
        }
       

        /// <summary>
        /// Entfernt ggf den lokalen HAshcode, so dass er neu ermittelt werden muss.
        /// </summary>
        /// <param name="PropertyName"></param>
        private void RemoveCustomHashcode(string PropertyName)
        {
            // Every key containing the name as substring is removed: the exact key, and combined
            // keys like "Name,Path".
            foreach (string tmpItem in _CustomHashCodes.Keys.ToList())
            {
                if (tmpItem.Contains(PropertyName))
                    _CustomHashCodes.Remove(tmpItem);
            }
        }

        /// <summary>
        /// Ermittelt einen Hash-Code der auf dem aktuellen Wert der Properties basiert.
        /// </summary>
        /// <param name="PropertyName">Properties, welcher sich aus einem einfachen Property-Namen oder bei Zusammengesetzte
        /// Properties (Path) aus dem Format Eingenschaft2.Eingenschaft1.Value zusammensetzt, welcher von links 
        /// nach rechts zu lesen ist.</param>
        /// <param name="UseUpperCase">Angabe, daß alle ermittelten Werte in Großbuchstaben umwandelt werden sollen, bevor der Hash ermittelt wird.</param>
              private Double GetCustomHashCode_Internal(string PropertyName, Boolean UseUpperCase, Object ValueObject)
        {

            Double retValue = 0;
            // Walks the dotted path from left to right, each step reading the property off the
            // previous value.
            foreach (var tmpValueProperty in PropertyName.Split('.'))
            {
                Object Value = null;

                // A null object reached along the path ends the walk with 0 and discards the hash
                // gathered so far.
                if (ValueObject == null)
                    return 0;

               var tmpPropertyObject = ValueObject.GetType().GetProperty(tmpValueProperty);

                // An unknown property name hashes as the text "nothing", and the rest of the path
                // then returns 0.
                if (tmpPropertyObject == null)
                {
                    Value = "nothing";
                    ValueObject = null;
                }

                if (ValueObject != null && Value == null)
                {
                    //  Wenn ein Property mit dem übergebenen Namen defniert ist, 
                    //  der Wert aus diesem Property zurückgeben.
                    Value = tmpPropertyObject.GetValue(ValueObject, null);

                    if (Value != null)
                        ValueObject = Value;

                    // A null value also hashes as "nothing"; the next step then returns 0.
                    if (Value == null)
                    {
                        Value = "nothing";
                        ValueObject = null;
                    }
                }

                // Every step adds its own value text, so "Category.Name" hashes the Category
                // object text plus the name text.
                var tmpString = (UseUpperCase ? Value.ToString().ToUpper() : Value.ToString());

                // Each character adds its code times 2009, independent of position.
                for (var i = 0; i < tmpString.Length; i++)
                    retValue = retValue + (tmpString[i] * 2009);
            }
            return retValue;
        }

        /// <summary>
        /// Ermittelt einen Hash-Code der auf dem aktuellen Wert der Properties basiert.
        /// </summary>
        /// <param name="PropertyName">Properties, welcher sich aus einem einfachen Property-Namen oder bei Zusammengesetzte
        /// Properties (Path) aus dem Format Eingenschaft2.Eingenschaft1.Value zusammensetzt, welcher von links 
        /// nach rechts zu lesen ist.</param>
        /// <param name="UseUpperCase">Angabe, daß alle ermittelten Werte in Großbuchstaben umwandelt werden sollen, bevor der Hash ermittelt wird.</param>
        public Double GetCustomHashCode(string PropertyName, Boolean UseUpperCase = true)
        {
            // Wenn der Hashcode nicht bereits ermittelt wurde
            if (!_CustomHashCodes.ContainsKey(PropertyName))
            {
                // The result is cached per name, and the first call decides the case mode; a later
                // call with another UseUpperCase gets the cached value.
                _CustomHashCodes[PropertyName] = GetCustomHashCode_Internal(PropertyName, UseUpperCase, this);
            }

            return _CustomHashCodes[PropertyName];
        }
        public Double GetCustomHashCode(List<string> PropertyNames, Boolean UseUpperCase = true)
        {

           var Hash = 0d;
           // The names are joined with commas as the cache key, so the same names in another order
           // are cached separately.
           var index = string.Join(",", PropertyNames);

           // Wenn der Hashcode nicht bereits ermittelt wurde
           if (!_CustomHashCodes.ContainsKey(index))
            {
               Hash = 0d;
               // The sum over the names is the same for any order.
               PropertyNames.ForEach(lName => Hash += GetCustomHashCode_Internal(lName, UseUpperCase, this));

               _CustomHashCodes[index] = Hash;
            }

            return _CustomHashCodes[index];
        }

        public virtual string GetRuleCompareValue()
        {
            return ToString();
        }

        public virtual void Update(ModelBase model)
        {
            ID = model.ID;
            // Taking over the Guid makes this object equal to the model while both have ID 0.
            _Guid = model.Guid;
        }

        public bool IsPropertyChanged(string name)
        {
           if (!IsChanged)
            return false;

         // Names are compared ignoring case in the current culture.
         return ChangedProperties.Find(property => string.Equals(name, property, StringComparison.CurrentCultureIgnoreCase)) != null;
        }


    #endregion

}
}
