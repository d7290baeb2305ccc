/*
 * A password-entry dialog view model with Cancel and Apply commands and a result value. The
 * Password and PasswordReply setters pass each new value through CheckPassword. When
 * DisallowSpecialChars is set, a value matching the BlockChars regex is rejected, a message is
 * shown and Apply is disabled. Apply closes the dialog only when both entries match or the second
 * box is not visible; otherwise the mismatch message appears and the dialog stays open.
 */
using Finanzmanager.Enums;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;
using System.Text.RegularExpressions;
using System.Windows;


namespace Finanzmanager.ViewModel.Window
{
	public class PasswordBox : ViewModelBase
	{
		public PasswordBox(string name, IUnityContainer unityContainer) : base(name, unityContainer)
		{
			// Close remains the result if the view is closed without either command firing.
			GetDialogResult = WindowResults.Close;
			CreateCommands();
		}

		private string _PasswordReply = string.Empty;
		private string _Password = string.Empty;

		/// <summary>
		/// Backs BtnApply's can-execute and reflects only the last value CheckPassword examined.
		/// </summary>
		private bool CanApply { get; set; } = true;

		public string Message { get; set; } = string.Empty;

		public string BlockChars { get; set; } = string.Empty;

		public int MaxLenght { get; set; } = -1;

		public string LblPWContent { get; set; } = string.Empty;

		public string LblPWReplyContent { get; set; } = string.Empty;

		public string ErrorMSGPasswordChars { get; set; } = string.Empty;

		public string ErrorMSGPasswordNotMatch { get; set; } = string.Empty;

		public string Password
		{
			get
			{
				return _Password;
			}

			set
			{
				// A rejected value leaves the last accepted password in place.
				if (CheckPassword(value))
				{
					_Password = value;
				}
			}
		}

		public string PasswordReply
		{
			get
			{
				return _PasswordReply;
			}

			set
			{
				if (CheckPassword(value))
				{
					_PasswordReply = value;
				}

			}
		}

		public WindowResults GetDialogResult { get; private set; }

		public bool DisallowSpecialChars { get; set; }

		public Visibility PasswordBox1Visible { get; set; }

		public Visibility PasswordBox2Visible { get; set; }

		private void CreateCommands()
		{
			System.Action<object> action = CommandFired;

			// Both commands share CommandFired, which tells them apart by the parameter's text. A
			// parameter reading "BtnCancel" cancels, and any other text counts as apply.
			Commands.Add("BtnCancel", new Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbruch"), new RelayCommand(action)));

			Commands.Add("BtnApply", new Command("BtnApply", lng.GetValue("Global", "BtnApply", "Übernehmen"),
				new RelayCommand(action, o => { return CanApply; })));
		}

		protected void CommandFired(object Parameter)
		{
			if (Parameter.ToString() == "BtnCancel")
			{
				GetDialogResult = WindowResults.Abort;
				Password = "";
				CloseView = true;
			}
			else
			{
				// Example: Password "abc" and PasswordReply "abd" with the second box Visible
				// shows the mismatch message; the same values with the box Collapsed apply.
				if (Password == PasswordReply || PasswordBox2Visible == Visibility.Hidden || PasswordBox2Visible == Visibility.Collapsed)
				{
					GetDialogResult = WindowResults.Apply;
					CloseView = true;
				}
				else
				{
					App.ShowMsgBox(ErrorMSGPasswordNotMatch, MessageBoxButton.OK, MessageBoxImage.Exclamation);
				}
			}
		}

		private bool CheckPassword(string TextToCheck)
		{
			// Either early exit accepts the text without touching CanApply.
			if (string.IsNullOrWhiteSpace(BlockChars))
			{
				return true;
			}

			if (!DisallowSpecialChars)
			{
				return true;
			}

			// BlockChars is a case-insensitive regex; with "[^a-z0-9]", the text "ab!" matches and
			// is rejected.
			if (Regex.IsMatch(TextToCheck, BlockChars, RegexOptions.IgnoreCase))
			{
				App.ShowMsgBox(ErrorMSGPasswordChars, MessageBoxButton.OK, MessageBoxImage.Exclamation);
				CanApply = false;
				return false;
			}
			else
			{
				CanApply = true;
				return true;
			}
		}
	}
}
