/*
 * Links one column of a DevExpress grid to the kind of import field it holds, during CSV import.
 * Labels for picking a field type come from ImportableFields in English or German. Whether a type
 * may be given to several columns, and whether it holds an amount, is worked out from the type
 * alone by the static helpers.
 */
using System.Collections.Generic;
using DevExpress.Xpf.Editors;
using DevExpress.Xpf.Grid;

namespace Finanzmanager.Import.CSV.View.Model
{
    public class Column
    {
        #region enum EColumnType

        /// <summary>
        /// NotSet is the first member and so the default value, which leaves a column made with the
        /// parameterless constructor unassigned.
        /// </summary>
        public enum EColumnType
        {
            NotSet,
            Date,
            Category,
            Purpose,
            BankAccount,
            Notice,
            Revenue,
            Expenditure,
            RevenueExpenditure,
            MetaData,
        }
        #endregion
        public EColumnType ColumnType { get; set; }
        public GridColumn DxColumn { get; set; }
        /// <summary>
        /// Recomputed from ColumnType on every read, so it follows any later change of the type.
        /// </summary>
        public bool MultiAssign => CanMultiAssign(ColumnType);

        #region Construktor

        public Column() { }
        /// <summary>
        /// Copies the reference to the same GridColumn, so both instances point at one grid column.
        /// </summary>
        public Column(Column Column)
        {
            DxColumn = Column.DxColumn;
            ColumnType = Column.ColumnType;
        }
        #endregion
        #region static methods

        /// <summary>
        /// The list order sets the order in which the labels are offered. It differs from the enum
        /// order: the three amount types follow Date.
        /// </summary>
        public static List<KeyValuePair<EColumnType, string>> ImportableFields(bool UseEnglishTranslation)
        {
            return new List<KeyValuePair<EColumnType, string>>()
            {
                new KeyValuePair<EColumnType, string>(EColumnType.NotSet, UseEnglishTranslation ? "Not required" : "Nicht zugeordnet"),
                new KeyValuePair<EColumnType, string>(EColumnType.Date, UseEnglishTranslation ? "Date" : "Datum"),
                new KeyValuePair<EColumnType, string>(EColumnType.RevenueExpenditure, UseEnglishTranslation ? "Amount" : "Betrag (beides)"),
                new KeyValuePair<EColumnType, string>(EColumnType.Expenditure, UseEnglishTranslation ? "Expenditure" : "Betrag (Ausgabe)"),
                new KeyValuePair<EColumnType, string>(EColumnType.Revenue, UseEnglishTranslation ? "Revenue" : "Betrag (Einnahme)"),
                new KeyValuePair<EColumnType, string>(EColumnType.Category, UseEnglishTranslation ? "Category" : "Kategorie"),
                new KeyValuePair<EColumnType, string>(EColumnType.Purpose, UseEnglishTranslation ? "Purpose" : "Verwendungszweck"),
                new KeyValuePair<EColumnType, string>(EColumnType.BankAccount, UseEnglishTranslation ? "Bankaccount" : "Konto"),
                new KeyValuePair<EColumnType, string>(EColumnType.Notice, UseEnglishTranslation ? "Notice" : "Notiz"),
                new KeyValuePair<EColumnType, string>(EColumnType.MetaData, UseEnglishTranslation ? "Meta data" : "Metadaten")
            };
        }
        /// <summary>
        /// Date, BankAccount and the three amount types give false. Every other type, including
        /// NotSet, gives true. For example, Category gives true.
        /// </summary>
        public static bool CanMultiAssign(EColumnType ColumnType)
        {
            switch (ColumnType)
            {
                case EColumnType.Date:
                case EColumnType.BankAccount:
                case EColumnType.Revenue:
                case EColumnType.Expenditure:
                case EColumnType.RevenueExpenditure:
                    return false;
            }
            return true;
        }

        /// <summary>
        /// True for the same three amount types that CanMultiAssign rejects.
        /// </summary>
        public static bool IsAmountColumn(EColumnType ColumnType)
        {
            return ColumnType == EColumnType.RevenueExpenditure
                || ColumnType == EColumnType.Revenue
                || ColumnType == EColumnType.Expenditure;
        }
        #endregion
    }
}
