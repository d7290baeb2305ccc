using Finanzmanager.Enums;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using System.Text.RegularExpressions;
using System.Windows.Input;

namespace Finanzmanager.ViewModel.Window
{
    /// <summary>
    /// DialogWindow für reine Frei Text Eingabe
    /// </summary>
    public class InputBox : ViewModelBase
    {
        #region Properties

        /// <summary>
        /// Starts empty rather than null so the Apply check and regex matching never see null
        /// before the first input.
        /// </summary>
        private string _Value = "";

        /// <summary>
        /// String der sobalt im Dialog eingegeben wird übertragen.
        /// Dieser wird vor der Übertragung an das Model noch verifiziert mit <see cref="BlockChars"/>.
        /// </summary>
        public string Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // A rejected value is dropped and the previous text stays, but CanExecuteOk is
                // still set to false, so Apply stays disabled until valid text arrives.
                if (VerifyInputValue(value))
                {
                    _Value = value;
                }
            }
        }

        /// <summary>
        /// Retung des Message Fensters [<see cref="WindowResults.Ok"/> oder <see cref="WindowResults.Cancel"/>]
        /// </summary>
        public WindowResults GetDialogResult { get; private set; }

        /// <summary>
        /// Caption im Message Fenster
        /// </summary>
        public string Message { get; set; } = string.Empty;

        /// <summary>
        /// Stringliste die Verboten ist, diese wird im Value property geprüft, können alle Regex Syntax verwendet werden.
        /// </summary>
        public string BlockChars { get; set; } = string.Empty;

        /// <summary>
        /// Freigabe für den Button [<see cref="ICommand"/>]
        /// </summary>
        private bool CanExecuteOk { get; set; }



        #endregion Properties

        #region Constructors

        public InputBox(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Close stands for a dialog shut without pressing either button; only the two commands
            // overwrite it.
            GetDialogResult = WindowResults.Close;
            CreateCommands();
        }



        #endregion Constructors

        #region Methods

        /// <summary>
        /// Anlage Commands
        /// </summary>
        private void CreateCommands()
        {
            Commands.Clear();
            Commands.Add("BtnCancel", new Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(CommandFired)));
            // Apply needs both the last entered text to pass BlockChars and Value to hold
            // non-whitespace text.
            Commands.Add("BtnApply", new Command("BtnApply", lng.GetValue("Global", "BtnApply", "Übernehmen"), new RelayCommand(CommandFired, n => CanExecuteOk && !string.IsNullOrWhiteSpace(Value))));
        }

        /// <summary>
        /// Event für Commands
        /// </summary>
        private void CommandFired(object Parameter)
        {
            if (Parameter == null)
                return;

            // The command parameter is the button key, so the case labels must match the keys
            // registered in CreateCommands.
            switch (Parameter.ToString())
            {
                case "BtnCancel":
                    GetDialogResult = WindowResults.Cancel;
                    CloseView = true;
                    break;
                case "BtnApply":
                    GetDialogResult = WindowResults.Ok;
                    CloseView = true;
                    break;
            }

        }

        /// <summary>
        /// Prüft auf Verbotene Strings
        /// </summary>
        private bool VerifyInputValue(string TextToCheck)
        {
            // An empty or whitespace-only pattern disables the check, so every input is accepted.
            if (!string.IsNullOrWhiteSpace(BlockChars))
            {
                // BlockChars is used as a regex pattern with case ignored; a match anywhere in the
                // text rejects it, e.g. pattern "[;|]" rejects "a;b".
                if (Regex.IsMatch(TextToCheck, BlockChars, RegexOptions.IgnoreCase))
                {
                    CanExecuteOk = false;
                    return false;
                }
                else
                {
                    CanExecuteOk = true;
                    return true;
                }
            }
            else
            {
                CanExecuteOk = true;
                return true;
            }
        }



        #endregion Methods
    }
}
