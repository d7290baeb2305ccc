/*
 * Backs a date-picking dialog: it starts with a Close result and today's date and registers one
 * apply command. Firing that command with "BtnApply" sets the result to Ok and asks the view to
 * close, so callers read GetDialogResult and SelectedDate afterwards.
 */
using System;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.Enums;

namespace Finanzmanager.ViewModel.Window
{
    class SelectDate : ViewModelBase
    {
        #region Konstruktoren
        public SelectDate(string name, Microsoft.Practices.Unity.IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Closing without applying reports Close.
            GetDialogResult = WindowResults.Close;
            SelectedDate = DateTime.Now;

            CreateCommands();
        }
        #endregion

        #region Eigenschaften
        public WindowResults GetDialogResult { get; private set; }
        public DateTime SelectedDate { get; set; }
        /// <summary>
        /// A null or empty Caption hides the title.
        /// </summary>
        public bool TitleVisible { get { return !string.IsNullOrEmpty(Caption); } }
        public string Caption { get; set; }
        #endregion

        #region private Methoden
        private void CreateCommands()
        {
            Commands.Clear();

            Action<object> f = CommandFired;
            // The key "BtnApply" must match the string CommandFired compares against.
            Commands.Add("BtnApply", new Command("BtnApply", lng.GetValue("Global", "BtnApply", "Übernehmen"), new RelayCommand(f, null, false)));
        }

        private void CommandFired(object Parameter)
        {
            // A missing parameter is ignored and leaves the result unchanged.
            if (Parameter == null)
            {
                return;
            }

            if (Parameter.ToString() =="BtnApply")
            {
                GetDialogResult = WindowResults.Ok;

                CloseView = true;
            }
        }
        #endregion

    }
}
