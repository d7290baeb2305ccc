/*
 * Tests the import rules. Conditions built from a field, an operator and a value are matched
 * directly against values, rules are checked for validity, and the rule window's view model saves
 * a rule and reads it back. The last test points APPDATA at a temp folder and lets this assembly
 * stand in for WPF's MessageBox, so it can run where WPF is absent.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading;
using Finanzmanager.Import.Rule.Model;
using Finanzmanager.Model;
using Xunit;
using RulesViewModel = Finanzmanager.Import.Rule.ViewModel.MainWindow;

namespace Finanzmanager.Tests
{
    // Rule.IsMatch(Booking) reads the booking's property named by the field and hands its value to
    // Condition.IsMatch; Booking holds a WPF Color and cannot load under Mono, so the values are
    // given here as Rule.IsMatch reads them.
    [Collection("APPDATA")]
    public class ImportTests
    {
        /// <summary>
        /// Each condition gets its own new Rule(false) as owner. The field's display name and
        /// internal name are both FieldName, and the operator's display name is the enum member's
        /// name.
        /// </summary>
        private static Condition NewCondition(string FieldName, ConditionField.EValueType ValueType, ConditionOperator.EOperator Operator, object Value)
        {
            return new Condition(new Rule(false)) {
                Field = new ConditionField() { DisplayName = FieldName, FieldName = FieldName, ValueType = ValueType },
                Operator = new ConditionOperator() { DisplayName = Operator.ToString(), Value = Operator },
                Value = Value
            };
        }

        /// <summary>
        /// Runs Action with the thread culture set to German and restores the old culture in
        /// finally, even when an assertion inside throws. The values '-12,50' and '05.03.2012'
        /// below need the German decimal comma and day-first date order to mean -12.5 and 5 March
        /// 2012.
        /// </summary>
        private static void InGerman(Action Action)
        {
            var lCulture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try { Action(); } finally { Thread.CurrentThread.CurrentCulture = lCulture; }
        }

        [Fact]
        public void ConditionsMatchTextAndModelObjectsIgnoringCase()
        {
            // Equals against a Category compares its name ignoring case. 'Mieten' shows the match
            // must be whole, not a prefix.
            var lCategory = NewCondition("Category", ConditionField.EValueType.String, ConditionOperator.EOperator.Equals, "miete");
            Assert.True(lCategory.IsMatch(new Category() { Name = "Miete" }));
            Assert.False(lCategory.IsMatch(new Category() { Name = "Mieten" }));

            // Contains also ignores case, and NotContains fails when the text holds the value in
            // another case.
            Assert.True(NewCondition("Purpose", ConditionField.EValueType.String, ConditionOperator.EOperator.Contains, "MAERZ").IsMatch("Miete Maerz Wohnung 3"));
            Assert.False(NewCondition("Purpose", ConditionField.EValueType.String, ConditionOperator.EOperator.NotContains, "maerz").IsMatch("Miete Maerz"));
            // Greater does not match text: 'B' after 'A' still gives false.
            Assert.False(NewCondition("Purpose", ConditionField.EValueType.String, ConditionOperator.EOperator.Greater, "A").IsMatch("B"));
        }

        [Fact]
        public void ConditionsCompareNumbersAndDaysAndMissWhatDoesNotParse()
        {
            InGerman(() =>
            {
                // Under German culture, '-12,50' is -12.5. The value -12.5 meets LowerThanEqual at
                // the bound, while -5 is greater and misses.
                var lAmount = NewCondition("AmountWithSign", ConditionField.EValueType.Number, ConditionOperator.EOperator.LowerThanEqual, "-12,50");
                Assert.True(lAmount.IsMatch(-12.5m));
                Assert.False(lAmount.IsMatch(-5m));

                var lDate = NewCondition("Date", ConditionField.EValueType.Date, ConditionOperator.EOperator.Greater, "05.03.2012");
                // Dates compare by day: 14:30 on 5 March is not greater than 5 March, while 6
                // March is.
                Assert.False(lDate.IsMatch(new DateTime(2012, 3, 5, 14, 30, 0)));
                Assert.True(lDate.IsMatch(new DateTime(2012, 3, 6)));

                // A value that does not parse as a number makes both Equals and NotEquals false.
                Assert.False(NewCondition("AmountWithSign", ConditionField.EValueType.Number, ConditionOperator.EOperator.Equals, "abc").IsMatch(1m));
                Assert.False(NewCondition("AmountWithSign", ConditionField.EValueType.Number, ConditionOperator.EOperator.NotEquals, "abc").IsMatch(1m));
            });
        }

        [Fact]
        public void RuleIsValidOnlyWithFilledConditionsAndAConsequence()
        {
            // A new rule starts with one condition whose value is empty and with no consequence,
            // so it is invalid.
            var lRule = new Rule(false) { Name = "Miete" };
            Assert.False(lRule.IsValid);
            lRule.Conditions[0].Value = "Wohnen";
            Assert.False(lRule.IsValid);
            // An offset booking whose offset account equals its bank account (2 and 2) is invalid.
            // Changing the offset account to 5 makes the rule valid.
            lRule.DataFields.BankAccount = 2;
            lRule.DataFields.IsOffsetBooking = true;
            lRule.DataFields.OffsetBankAccount = 2;
            Assert.False(lRule.IsValid);
            lRule.DataFields.OffsetBankAccount = 5;
            Assert.True(lRule.IsValid);
            // A condition without an operator makes the rule invalid again.
            lRule.Conditions[0].Operator = null;
            Assert.False(lRule.IsValid);
        }

        [Fact]
        public void SavesAndRestoresRulesAsTheRuleWindowDoes()
        {
            // A fresh folder is set as APPDATA for the whole process. The class's xUnit collection
            // keeps this test from running alongside the other tests of that collection.
            string lAppData = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(lAppData, "SybeTro"));
            Environment.SetEnvironmentVariable("APPDATA", lAppData);
            // Under Mono, which has no WPF, the window's MessageBox calls bind to MessageBox.cs of this assembly.
            AppDomain.CurrentDomain.AssemblyResolve += (o, e) => e.Name.StartsWith("PresentationFramework,") ? typeof(ImportTests).Assembly : null;
            var lWindow = new RulesViewModel(1);
            var lSaved = new Rule(false) { Name = "Miete" };
            lSaved.Conditions[0].Value = "Wohnen";
            lSaved.DataFields.Category = 3;
            lWindow.Rules.Add(lSaved);
            // Runs the save command the way the window's button would, passing the command name as
            // the parameter.
            lWindow.Commands["BtnSaveRule"].Action.Execute("BtnSaveRule");

            // A second view model with the same argument reads the saved rules back. Single
            // requires exactly the one saved rule.
            var lRule = new RulesViewModel(1).Rules.Single();
            Assert.Equal("Miete", lRule.Name);
            Assert.Equal(3, lRule.DataFields.Category);
            Assert.True(lRule.Conditions[0].IsMatch(new Category() { Name = "Wohnen" }));
            // Each restored condition must point back to the restored rule.
            Assert.Same(lRule, lRule.Conditions[0].Rule);
            var lChanged = new List<string>();
            lRule.PropertyChanged += (o, e) => lChanged.Add(e.PropertyName);
            lRule.Conditions.Clear();
            // Clearing the conditions must raise PropertyChanged for IsValid.
            Assert.Contains("IsValid", lChanged);
        }
    }
}
