/*
 * Runs a two-stage exchange with a web app. Loading fetches bookings from the server into
 * ImportBookings so the user can review and edit them. Importing writes the marked rows into the
 * local database, then pushes users, categories, monthly category sums, bank accounts with
 * balances, templates, tags and, if the server settings ask for it, journaled bookings back to the
 * server. Both stages run on a background task that first checks the server's sync version and
 * logs in with the stored credentials, while a topmost busy window on the UI thread shows the
 * current step. Two flags are cleared while a stage runs and gate the buttons and row
 * double-click.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Classes.Services;
using Finanzmanager.Controller;
using Finanzmanager.CustomTypes;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Microsoft.Practices.Unity;
using BankAccount = Finanzmanager.Model.BankAccount;

namespace Finanzmanager.ViewModel.Window
{
	using System.Collections.Generic;
	using System.Collections.ObjectModel;

	public class WebSync : ViewModelBase
	{
		/// <summary>
		/// Busy window of the current run; a new one is created per run and closed from the task's
		/// catch or finally block.
		/// </summary>
		private View.Window.BusyIndicator _BusyIndicator;
		/// <summary>
		/// Review list filled through the dispatcher by the load stage and read by the import
		/// stage; rows stay in it after import with their flags changed.
		/// </summary>
		private ObservableCollection<ImportBooking> _ImportBookings = new ObservableCollection<ImportBooking>();
		/// <summary>
		/// Selects which server list the load stage fetches: unsynced bookings when false, already
		/// synced ones when true.
		/// </summary>
		private bool _ShowAlreadySynchronizedBookings;
		private int _PBMax;
		private int _PBValue;
		private bool _ShowProgressPopup;
		/// <summary>
		/// Server client resolved once in the constructor and shared by both stages, so its
		/// logged-in state carries over and later runs skip Connect.
		/// </summary>
		private Classes.Services.WebSync WebSyncController;
		/// <summary>
		/// Gate for loading and row double-click; starts true, is cleared when a stage starts and
		/// is set back in that stage's finally block.
		/// </summary>
		private bool CanExecuteGetBookingsBtn { get; set; } = true;
		/// <summary>
		/// Gate for the import button; false until a load stage has added its rows, and cleared
		/// again when the import starts.
		/// </summary>
		private bool CanExecuteImportBtn { get; set; }

		public WebSync(string name, Microsoft.Practices.Unity.IUnityContainer unityContainer) : base(name, unityContainer)
		{
			CreateCommands();
			// Resolves the server client with its constructor parameter "Website" overridden to
			// the web app's base address.
			WebSyncController = IUContainer.Resolve<Classes.Services.WebSync>(new Microsoft.Practices.Unity.ResolverOverride[]
			{
				new Microsoft.Practices.Unity.ParameterOverride("Website", "https://www.mobile.webapp.example/")
			});
		}

		public ObservableCollection<ImportBooking> ImportBookings
		{
			get { return _ImportBookings; }
			set
			{
				_ImportBookings = value;
				OnPropertyChanged("ImportBookings");
			}
		}

		public int PBMax
		{
			get { return _PBMax; }
			set
			{
				_PBMax = value;
				OnPropertyChanged("PBMax");
			}
		}

		public int PBValue
		{
			get { return _PBValue; }
			set
			{
				_PBValue = value;
				OnPropertyChanged("PBValue");
			}
		}

		public bool ShowProgressPopup
		{
			get { return _ShowProgressPopup; }
			set
			{
				_ShowProgressPopup = value;
				OnPropertyChanged("ShowProgressPopup");
			}
		}

		/// <summary>
		/// The setter maps null to an empty string, so neither the setting nor the XML entry holds
		/// null, and writes the XML on every set.
		/// </summary>
		public string Username
		{
			get { return ProgramSetting.WebAppUser; }
			set
			{
				if (value == null)
				{
					value = string.Empty;
				}

				ProgramSetting.WebAppUser = value;
				OnPropertyChanged("Username");

				WriteValueToXml("Finanzmanager/Settings/Premium/WebApp", "User", value);
			}
		}

		/// <summary>
		/// The plain value stays in ProgramSetting for Connect; only a non-empty value is encrypted
		/// and written to XML, so clearing it changes the setting but not the stored XML entry.
		/// </summary>
		public string Password
		{
			get { return ProgramSetting.WebAppPassword; }
			set
			{
				ProgramSetting.WebAppPassword = value;
				OnPropertyChanged("Password");

				if (!string.IsNullOrEmpty(value))
				{
					using (var Aes = new AES.OpenSSL(null, null))
					{
						WriteValueToXml("Finanzmanager/Settings/Premium/WebApp", "Password", Aes.Encrypt(value, null, null));
					}
				}
			}
		}

		public bool ShowAlreadySynchronizedBookings
		{
			get { return _ShowAlreadySynchronizedBookings; }
			set
			{
				_ShowAlreadySynchronizedBookings = value;
				OnPropertyChanged("ShowAlreadySynchronizedBookings");
			}
		}

		/// <summary>
		/// Clears and registers the three buttons and the row double-click behaviour; the button
		/// labels come from the language file with German fallbacks, and CommandFired compares its
		/// parameter's text with these key names.
		/// </summary>
		private void CreateCommands()
		{
			Commands.Clear();
			Commands.Add("BtnCancel", new Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(CommandFired)));
			Commands.Add("BtnImportSync", new Command("BtnImportSync", lng.GetValue("WebSync", "BtnImportSync", "Importieren und Synchronisieren"), new RelayCommand(CommandFired,
				delegate (object o)
				{
					return CanExecuteImportBtn;
				})));
			Commands.Add("BtnGetBookings", new Command("BtnGetBookings", lng.GetValue("WebSync", "BtnGetBookings", "Buchungen laden"), new RelayCommand(CommandFired,
				delegate (object o)
				{
					// Loading needs both credentials set and no stage running; the import flag is
					// checked separately.
					return CanExecuteGetBookingsBtn && !string.IsNullOrEmpty(Username) && !string.IsNullOrEmpty(Password);
				})));

			AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand
			{
				ExecuteDelegate = RowDoubleClick,
				CanExecuteDelegate = delegate (object o)
				{
					// Editing by double-click needs rows and no running stage.
					return ImportBookings.Count > 0 && CanExecuteGetBookingsBtn;
				},
			});
		}

		/// <summary>
		/// Dispatches on the parameter's text; a null parameter does nothing and an unknown name
		/// falls through all the checks without effect.
		/// </summary>
		private void CommandFired(object Parameter)
		{
			if (Parameter == null)
			{
				return;
			}

			var CommandName = Parameter.ToString();
			if (CommandName == "BtnCancel")
			{
				CloseView = true;
				return;
			}
			if (CommandName == "BtnGetBookings")
			{
				try
				{
					// Both gates are cleared on the UI thread before the busy window opens, so
					// neither button can start a second run while this one is open.
					CanExecuteImportBtn = false;
					CanExecuteGetBookingsBtn = false;
					_BusyIndicator = new View.Window.BusyIndicator(Application.Current.MainWindow)
					{
						BusyIndicatorText = lng.GetValue("WebSync", "SyncStarted", "Synchronisieren ..."),
						Topmost = true
					};
					_BusyIndicator.Show();
					// Old rows are removed before the task starts, so results of different loads
					// never mix.
					ImportBookings.Clear();
					// Server calls run off the UI thread; every change to the busy window or the
					// collection goes through Dispatcher.Invoke because both belong to the UI
					// thread.
					System.Threading.Tasks.Task.Factory.StartNew(delegate ()
					{
						try
						{
							var Version = WebSyncController.GetWebAppSyncVersion();
							// The server version must equal the expected string exactly; a
							// mismatch throws into the catch below, which closes the window and
							// shows both versions.
							if (!Version.Equals("4.0.1.0"))
							{
								throw new Exception(string.Format("Not supported Web-App Version! {0}\r\n{1}",
									!string.IsNullOrEmpty(Version) ? Version : "", "Excpected version: 4.0.1.0"));
							}

							if (!WebSyncController.IsLoggedIn)
							{
								Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "ProcessingLogin", "Anmelden ..."));
								// A failed login ends the task without a message; finally still
								// closes the window and re-enables loading, and import stays
								// disabled.
								if (!WebSyncController.Connect(Username, Password))
								{
									return;
								}
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "ProcessingGetBookings", "Offene Buchungen laden ..."));
							// The list includes the per-user balance pseudo-accounts added by
							// GetBankAccounts, which the server call receives along with the real
							// accounts.
							var BankAccounts = GetBankAccounts();

							List<ImportBooking> Bookings = null;
							if (!ShowAlreadySynchronizedBookings)
							{
								Bookings = WebSyncController.GetUnsyncedBookings(BankAccounts);
							}
							else
							{
								Bookings = WebSyncController.GetSyncedBookings(BankAccounts);
							}

							// A null result ends the run with an empty list and import still
							// disabled.
							if (Bookings == null)
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(delegate ()
							{
								Bookings.ForEach(delegate (ImportBooking lBooking)
								{
									ImportBookings.Add(lBooking);
								});
							});

							// Import becomes possible only after the rows have been added.
							CanExecuteImportBtn = true;
						}
						catch (Exception ex)
						{
							// Closing here makes IsVisible false, so the finally block skips a
							// second close.
							Application.Current.Dispatcher.Invoke(() =>
							{
								_BusyIndicator.Close();
								return true;
							});
							App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
						}
						finally
						{
							CanExecuteGetBookingsBtn = true;
							if (_BusyIndicator.IsVisible)
							{
								Application.Current.Dispatcher.Invoke(delegate ()
								{
									_BusyIndicator.Close();
								});
							}
						}
					});
					return;
				}
				catch (Exception ex)
				{
					CanExecuteGetBookingsBtn = true;
					if (_BusyIndicator.IsVisible)
					{
						_BusyIndicator.Close();
					}
					App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
					return;
				}
			}
			if (CommandName == "BtnImportSync")
			{
				ImportAndSync();
			}
		}

		/// <summary>
		/// Opens the booking editor modally on the given row. For a row owned by another user, the
		/// account choices are loaded for that user instead of the current one. A dialog result of
		/// 0 marks the row for import. Returns false only when an exception occurred.
		/// </summary>
		private bool EditItem(ImportBooking ImportBooking)
		{
			try
			{
				using (var Editor = IUContainer.Resolve<EditBooking>(new Microsoft.Practices.Unity.ResolverOverride[]
				{
					new Microsoft.Practices.Unity.ParameterOverride("name", "")
				}))
				{
					Editor.IsTitleEnabled = false;
					Editor.Booking = ImportBooking;
					if (!ImportBooking.User.Equals(ProgramInfo.CurrentUser))
					{
						Editor.BankAccounts = IUContainer.Resolve<Main>().BankAccount.GetAll(ImportBooking.User.ID);
					}

					IUContainer.Resolve<WindowController>().ShowDialog(Editor, null);

					if (Editor.DialogResult == 0)
					{
						ImportBooking.ImportMe = true;
					}

					return true;
				}
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
				App.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException("Function [EditItem] Class [ImportFile]", ex));

				return false;
			}
		}

		/// <summary>
		/// Writes every row marked ImportMe to the database. A row needs a user with a positive ID
		/// (otherwise a message per row), a category with a positive ID and a date that is set.
		/// Rows that are saved become IsImported and lose ImportMe, so a repeated run does not
		/// insert them again. Missing categories and unset dates are each reported once after the
		/// loop. Returns true even when rows were skipped, and false only on an exception.
		/// </summary>
		private bool ImportBookingsIntoDatabase()
		{
			try
			{
				var MissingCategory = false;
				var InvalidDate = false;

				using (var Database = IUContainer.Resolve<Main>())
				{
					foreach (var Item in ImportBookings)
					{
						if (!Item.ImportMe)
						{
							continue;
						}
						if (Item.User == null || Item.User.ID <= 0)
						{
							App.ShowMsgBox(string.Format(
								lng.GetValue("WebSync", "NoUserSet", "Für die Buchung '{0}' ist kein Benutzer festgelegt worden!"), Item.Purpose),
								MessageBoxButton.OK, MessageBoxImage.Exclamation);
							continue;
						}
						if (Item.Category != null && Item.Category.ID > 0)
						{
							// A date whose short form reads 01.01.0001, as an unset DateTime does,
							// counts as not set and the row is not inserted.
							if (Item.Date.ToShortDateString() != "01.01.0001")
							{
								var Saved = false;
								// The booking's month is passed as the first insert argument; the
								// offset pair below reads Item.ID after this insert.
								if (Database.Booking.Insert((byte)Item.Date.Month, Item, false))
								{
									if (Item.IsOffsetBooking)
									{
										// Mirror booking of an offset booking: accounts swapped,
										// kind flipped, linked back through OffsetBookingID.
										// Example: an expenditure of 50 from account A with offset
										// account B yields a revenue of 50 on B with offset
										// account A.
										var offset = new Booking(Item)
										{
											OffsetBookingID = Item.ID,
											BankAccount = Item.OffsetBankAccount,
											OffsetBankAccount = Item.BankAccount,
											Kind = Item.Kind == Booking.Expenditure ? Booking.Revenue : Booking.Expenditure
										};
										if (Database.Booking.Insert((byte)offset.Date.Month, offset, false))
										{
											Saved = true;
										}
										else
										{
											App.ShowMsgBox(lng.GetValue("WebSync", "SaveBookingError", "Folgende Buchung konnte nicht gespeichert werden:") +
												Environment.NewLine + "''" + Item.Purpose + "''", MessageBoxButton.OK, MessageBoxImage.Exclamation);
											// If the mirror cannot be saved, the first half is
											// deleted again by its ID, so no unpaired offset
											// booking remains and the row stays marked for import.
											if (Item.ID > 0)
											{
												Database.Booking.Delete(string.Format("Where ID = {0}", Item.ID));
											}
										}
									}
									else
									{
										Saved = true;
									}
									if (Saved)
									{
										Item.IsImported = true;
										Item.ImportMe = false;
									}
									OnPropertyChanged("ImportBookings");
								}
							}
						}
						if (Item.Date.ToShortDateString() == "01.01.0001")
						{
							InvalidDate = true;
						}
						if (Item.Category == null)
						{
							MissingCategory = true;
						}
					}
				}

				if (MissingCategory)
				{
					App.ShowMsgBox(lng.GetValue("WebSync", "NoCategorySet",
						"Für mindestens einen zu importierenden Eintrag wurde keine Kategorie festgelegt!"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
				}

				if (InvalidDate)
				{
					App.ShowMsgBox(lng.GetValue("WebSync", "NoValidDate",
						"Für mindestens einen zu importierenden Eintrag wurde kein gültiges Datum festgelegt!"), MessageBoxButton.OK, MessageBoxImage.Exclamation);
				}

				// Reloads the content in the background whenever the list has rows, even if
				// nothing was saved.
				if (ImportBookings.Count > 0)
				{
					System.Threading.Tasks.Task.Factory.StartNew(() => IUContainer.Resolve<ContentReader>().ReadAll());
				}

				return true;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
				App.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException("Function [ImportBookingsIntoDatabase]", ex));

				return false;
			}
		}

		/// <summary>
		/// Sums monthly income and expenses per user, category, month and bank account for the
		/// server. All bookings are loaded, split bookings are replaced by their parts, and offset
		/// bookings are dropped unless the setting counts them. Bookings without a user are
		/// skipped. Example: expenditures of 20 and 30 by one user in one category, month and
		/// account give one entry with Expenditure 50, while a revenue of 10 on another account
		/// adds a second entry. Returns null after a message on failure.
		/// </summary>
		private List<CustomTypes.WebSync.CategoryValues> GetCategoryVaules()
		{
			try
			{
				var Values = new List<CustomTypes.WebSync.CategoryValues>();
				List<Booking> Bookings = null;
				Bookings = IUContainer.Resolve<Main>().Booking.GetAll(false);

				var SplitBookings = Bookings.FindAll((Booking lBooking) => lBooking.IsSplitBooking);
				foreach (var lSplitBooking in SplitBookings)
				{
					// The parts are appended while iterating the separate SplitBookings list; the
					// originals are removed afterwards so each amount is counted once.
					Bookings.AddRange(Classes.Functions.Converter.SplitBookingToBookings.ToBookings(lSplitBooking));
				}
				SplitBookings.ForEach(delegate (Booking lBooking) { Bookings.Remove(lBooking); });

				if (!ProgramSetting.ConsiderOffsetBookings)
				{
					Bookings = Bookings.FindAll((Booking lBooking) => !lBooking.IsOffsetBooking);
				}

				var UserGroups = from Booking in Bookings group Booking by Booking.User;
				foreach (var UserGroup in UserGroups)
				{
					if (UserGroup.Key == null) continue;

					var CategoryGroups = from Booking in UserGroup group Booking by Booking.Category;
					foreach (var CategoryGroup in CategoryGroups)
					{
						// The day is fixed to 01, so all bookings of one month share a single text
						// key in the same format as the server's Date.
						var DateGroups = from Booking in CategoryGroup group Booking by $"{Booking.Date:yyyy-MM-01}";
						foreach (var DateGroup in DateGroups)
						{
							foreach (var Booking in DateGroup)
							{
								CustomTypes.WebSync.CategoryValues CategoryValues = null;
								// A booking without an account is keyed as account ID 0, so all
								// such bookings of a month share one entry.
								CategoryValues = Values.Find(lValue => lValue.CategoryID == CategoryGroup.Key.ID && lValue.UserID == UserGroup.Key.ID &&
									lValue.Date == DateGroup.Key && lValue.BankAccountID == (Booking.BankAccount != null ? Booking.BankAccount.ID : 0));
								if (CategoryValues == null)
								{
									Values.Add(new CustomTypes.WebSync.CategoryValues
									{
										CategoryID = CategoryGroup.Key.ID,
										UserID = UserGroup.Key.ID,
										Date = DateGroup.Key,
										BankAccountID = Booking.BankAccount != null ? Booking.BankAccount.ID : 0
									});
									CategoryValues = Values.Last();
								}

								if (Booking.Kind == Booking.Expenditure)
								{
									CategoryValues.Expenditure += Booking.Amount;
								}
								else
								{
									CategoryValues.Revenue += Booking.Amount;
								}
							}
						}
					}
				}

				return Values;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(lng.GetValue("WebSync", "GetCategorySummaryError", "Beim Berechnen der Zusammenfassung der Kategorien trat ein Fehler auf!"),
					MessageBoxButton.OK, MessageBoxImage.Exclamation);
				App.GlobalExceptionHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Returns all stored bank accounts plus one balance pseudo-account per program user, with
		/// ID -2 and IsBalance set. Its start date is the first day of the month of the user's
		/// earliest booking; a booking on the 17th gives the 1st of that month. A user without
		/// bookings falls back to January 1 of the smallest year in the database. Returns null
		/// after a message on failure.
		/// </summary>
		private List<BankAccount> GetBankAccounts()
		{
			try
			{
				var BankAccounts = IUContainer.Resolve<Main>().BankAccount.GetAll();
				var AllBookings = IUContainer.Resolve<Main>().Booking.GetAll(false);
				foreach (var User in ProgramInfo.ProgramUser)
				{
					var StartDate = new DateTime(Convert.ToInt32(ProgramInfo.YearsInDatabase.Min()), 1, 1);
					var UserBookings = AllBookings.FindAll((Booking lBooking) => lBooking.User != null && lBooking.User.ID == User.ID);

					if (UserBookings != null && UserBookings.Count > 0)
					{
						StartDate = UserBookings.Min((Booking lBooking) => lBooking.Date);
						StartDate = new DateTime(StartDate.Year, StartDate.Month, 1);
					}
					BankAccounts.Add(new BankAccount
					{
						ID = -2,
						User = User,
						Name = "Bilanz",
						IsBalance = true,
						StartDate = StartDate
					}
					);
				}

				return BankAccounts;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(lng.GetValue("WebSync", "GetAllBankAccountsError", "Beim Ermitteln der Bankkonten trat ein Fehler auf!") + Environment.NewLine + ex.Message,
					MessageBoxButton.OK, MessageBoxImage.Exclamation);
				return null;
			}
		}

		/// <summary>
		/// Builds monthly server balance rows for each account. The balance calculator gets only
		/// the account owner's bookings and the years from the account's start year on, using
		/// GetBalance for pseudo-accounts and GetValues otherwise. For each returned month, that
		/// user's bookings are then summed into expenditure and revenue. Returns null after a
		/// message on failure.
		/// </summary>
		private List<CustomTypes.WebSync.BankAccountBalance> GetBankAccountBalances(List<BankAccount> BankAccounts)
		{
			List<Booking> AllBookings;
			List<CustomTypes.WebSync.BankAccountBalance> WebSyncBalances;

			try
			{
				WebSyncBalances = new List<CustomTypes.WebSync.BankAccountBalance>();
				AllBookings = IUContainer.Resolve<Main>().Booking.GetAll(false);

				BankAccounts.ForEach(delegate (BankAccount lBankAccount)
				{
					List<CustomTypes.BankAccountBalance> _Valuesobj = null;

					using (var _ValueCalculator = IUContainer.Resolve<Controller.BankAccount>())
					{
						var ConsiderYears = new List<string>();
						ProgramInfo.YearsInDatabase.ForEach(delegate (string lYear) {
							if (Convert.ToInt32(lYear) >= lBankAccount.StartDate.Year)
							{
								ConsiderYears.Add(lYear);
							}
						});
						var RelevantBookings = AllBookings.FindAll((Booking lBooking) => lBooking.User != null && lBooking.User.ID == lBankAccount.User.ID);

						if (lBankAccount.IsBalance)
						{
							_Valuesobj = _ValueCalculator.GetBalance(lBankAccount, new List<CustomTypes.BankAccountBalance>(), RelevantBookings,
								ConsiderYears);
						}
						else
						{
							_Valuesobj = _ValueCalculator.GetValues(lBankAccount, new List<CustomTypes.BankAccountBalance>(), RelevantBookings,
								ConsiderYears);
						}

						if (_Valuesobj != null)
						{
							var AccountBalances = new List<CustomTypes.WebSync.BankAccountBalance>();
							foreach (CustomTypes.BankAccountBalance Balance in _Valuesobj)
							{
								decimal Expenditure, Revenue;
								Expenditure = Revenue = 0;
								foreach (Booking BalanceBooking in RelevantBookings.Cast<Booking>().Where(lBooking => lBooking.Date.Month == Balance.Month &&
											lBooking.Date.Year == Balance.Year && lBooking.User != null && lBooking.User.ID == Balance.User.ID))
								{
									// A positive account ID counts only bookings on that account;
									// a negative ID (the balance pseudo-account) counts every
									// booking of the user except offset bookings. Example:
									// expenditure 40 on account 3 and revenue 100 on account 4
									// give account 3 Exp 40 and Rev 0, and the balance row Exp 40
									// and Rev 100.
									if ((Balance.BankAccountID > 0 && (BalanceBooking.BankAccount == null || BalanceBooking.BankAccount.ID != Balance.BankAccountID)) ||
										(Balance.BankAccountID < 0 && BalanceBooking.IsOffsetBooking))
									{
										continue;
									}

									if (BalanceBooking.Kind == Booking.Expenditure)
									{
										Expenditure += BalanceBooking.Amount;
									}
									else
									{
										Revenue += BalanceBooking.Amount;
									}
								}
								AccountBalances.Add(new CustomTypes.WebSync.BankAccountBalance
								{
									Revenue = Revenue,
									UserID = Balance.User.ID,
									Balance = Balance.Balance,
									Expenditure = Expenditure,
									BankAccountID = Balance.BankAccountID,
									Date = string.Format("{0:yyyy-MM-01}", new DateTime(Balance.Year, (int)Balance.Month, 1))
								});
							}
							lock (WebSyncBalances)
							{
								WebSyncBalances.AddRange(AccountBalances);
							}
						}
					}
				});

				return WebSyncBalances;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(lng.GetValue("WebSync", "GetBankAccountBalancesError", "Beim Berechnen der Kontostände trat ein Fehler auf!") + Environment.NewLine + ex.Message,
					MessageBoxButton.OK, MessageBoxImage.Exclamation);
				return null;
			}
		}

		/// <summary>
		/// Concatenates the templates of every given user; any failure returns null after a
		/// message, which ends the import stage.
		/// </summary>
		private List<BookingTemplate> GetAllTemplates(List<User> Users)
		{
			try
			{
				var Templates = new List<BookingTemplate>();
				foreach (var User in Users)
				{
					Templates.AddRange(IUContainer.Resolve<Main>().BookingTemplate.GetAll(User));
				}

				return Templates;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(lng.GetValue("WebSync", "GetAllTemplatesError", "Beim auslesen aller Buchungsvorlagen trat ein Fehler auf!"),
					MessageBoxButton.OK, MessageBoxImage.Exclamation);
				App.GlobalExceptionHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Returns action and booking pairs for the server. If the settings hold a valid last
		/// full-sync date, only bookings journaled since then are sent, each with its journal
		/// action, and bookings without an action are dropped. Otherwise all bookings are sent, and
		/// those without a journal entry default to "update".
		/// </summary>
		private List<KeyValuePair<string, Booking>> GetAllBookings(Dictionary<string, object> UserWebAppSettings)
		{
			try
			{
				string DefaultAction = null;

				var Bookings = new List<Booking>();
				var list = new List<KeyValuePair<string, Booking>>();
				List<CustomTypes.MetaDatabase.BookingJournalEntry> BookingJournal = null;

				using (var Database = IUContainer.Resolve<Main>())
				{
					if (UserWebAppSettings.ContainsKey("last sync of all bookings") && Utilities.Common.IsDate(UserWebAppSettings["last sync of all bookings"]) && UserWebAppSettings["last sync of all bookings"].ToString() != "01.01.0001")
					{
						BookingJournal = IUContainer.Resolve<Controller.MetaDatabase>().GetBookingJournal(DateTime.Parse(UserWebAppSettings["last sync of all bookings"].ToString()));
						// Returning early on an empty journal keeps the ID list below from being
						// built with no entries.
						if (BookingJournal.Count <= 0)
						{
							return list;
						}
						var whereClause = "id IN (";
						whereClause += string.Join(",", from o in BookingJournal
									   select o.Id.ToString());
						whereClause += ")";
						Bookings.AddRange(Database.Booking.GetAll(whereClause, false));
						var deletes = BookingJournal.FindAll(delegate (CustomTypes.MetaDatabase.BookingJournalEntry lJournal)
												  {
													  return string.Equals(lJournal.Action, "delete", StringComparison.InvariantCultureIgnoreCase);
												  });
						// Deleted bookings no longer exist in the database, so placeholders that
						// carry only the ID are added to send the delete.
						foreach (var delete in deletes)
						{
							var DeletedBooking = new Booking();
							DeletedBooking.ID = delete.Id;
							Bookings.Add(DeletedBooking);
						}
					}
					else
					{
						BookingJournal = IUContainer.Resolve<Controller.MetaDatabase>().GetBookingJournal();
						Bookings.AddRange(Database.Booking.GetAll(false));
						DefaultAction = "update";
					}
				}

				foreach (var booking in Bookings)
				{
					var JournalEntry = BookingJournal.Find((CustomTypes.MetaDatabase.BookingJournalEntry lEntry) => lEntry.Id == booking.ID);
					var key = ((JournalEntry != null && !string.IsNullOrEmpty(JournalEntry.Action)) ? JournalEntry.Action : (DefaultAction ?? ""));
					if (!string.IsNullOrEmpty(key))
					{
						list.Add(new KeyValuePair<string, Booking>(key, booking));
					}
				}

				return list;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(lng.GetValue("WebSync", "GetAllBookingsError", "Beim auslesen aller Buchungen trat ein Fehler auf!"),
					MessageBoxButton.OK, MessageBoxImage.Exclamation);
				App.GlobalExceptionHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Sends every tag with its journal action, or "update" when none is journaled, plus the
		/// PreviousName from the journal or the current name. Deleted tags come only from the
		/// journal because they are no longer among the stored tags. Returns null after a message
		/// on failure.
		/// </summary>
		private List<KeyValuePair<string, object>> GetAllTags()
		{
			try
			{
				var Result = new List<KeyValuePair<string, object>>();
				var TagJournal = IUContainer.Resolve<Controller.MetaDatabase>().GetTagJournal();
				var AllTags = IUContainer.Resolve<Main>().Tags.GetAll();
				foreach (var Tag in AllTags)
				{
					var JournalEntry = TagJournal.Find(lEntry => lEntry.Id == Tag.ID);
					var s = JournalEntry == null || string.IsNullOrEmpty(JournalEntry.Action) ? "update" : JournalEntry.Action;
					if (!string.IsNullOrEmpty(s))
					{
						Result.Add(new KeyValuePair<string, object>(s, new
						{
							Id = Tag.ID,
							Name = Tag.Name,
							PreviousName = JournalEntry != null ? JournalEntry.PreviousName : Tag.Name
						}));
					}
				}

				foreach (var lJournal in TagJournal)
				{
					if (lJournal.Action == "delete")
					{
						Result.Add(new KeyValuePair<string, object>("delete", new
						{
							Id = lJournal.Id,
							Name = lJournal.Name,
							PreviousName = lJournal != null ? lJournal.PreviousName : lJournal.Name
						}));
					}
				}

				return Result;
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(lng.GetValue("WebSync", "GetAllTagsError", ""), MessageBoxButton.OK, MessageBoxImage.Exclamation);
				App.GlobalExceptionHandler(ex);
				return null;
			}
		}

		/// <summary>
		/// Anything other than an ImportBooking, including null, is ignored.
		/// </summary>
		private void RowDoubleClick(object sender)
		{
			if (sender == null || !(sender is ImportBooking))
			{
				return;
			}

			EditItem((ImportBooking)sender);
		}

		/// <summary>
		/// Runs the import stage in a fixed order: version check, login, server user settings
		/// (required), local import, then notifying the server of imported web IDs, followed by the
		/// uploads of users, categories, category values, accounts, balances, templates, tags, the
		/// optional booking sync and the user settings. A step returning false or null ends the run
		/// silently; the remaining steps are skipped, and finally re-enables loading only.
		/// </summary>
		public void ImportAndSync()
		{
			try
			{
				var Watch = new System.Diagnostics.Stopwatch();
				Watch.Start();

				CanExecuteImportBtn = false;
				CanExecuteGetBookingsBtn = false;
				_BusyIndicator = new View.Window.BusyIndicator(Application.Current.MainWindow)
				{
					BusyIndicatorText = lng.GetValue("WebSync", "ImportBookings", "Importiere Buchungen ..."),
					Topmost = true
				};

				_BusyIndicator.Show();

				System.Threading.Tasks.Task.Factory.StartNew(delegate ()
				{
					try
					{
						var Version = WebSyncController.GetWebAppSyncVersion();
						if (!Version.Equals("4.0.1.0"))
						{
							throw new Exception(string.Format("Not supported Web-App Version! {0}\r\n{1}",
								!string.IsNullOrEmpty(Version) ? Version : "", "Excpected version: 4.0.1.0"));
						}

						if (!WebSyncController.IsLoggedIn)
						{
							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "ProcessingLogin", "Anmelden ..."));
							if (!WebSyncController.Connect(Username, Password))
							{
								return;
							}
						}

						var UserWebAppSettings = WebSyncController.GetWebAppUserSettings();
						if (UserWebAppSettings == null)
						{
							throw new Exception("Unable to read user settings from server!");
						}

						// When the local import fails, the server is not updated at all.
						if (ImportBookingsIntoDatabase())
						{
							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebBookings", "Aktualisiere Buchungen auf dem Webserver ..."));
							var ImportedIDs = new List<int>();
							// Collects the web IDs of every row flagged IsImported, including rows
							// imported by an earlier run on the same list.
							ImportBookings.ForEach(delegate (ImportBooking lBooking)
							{
								if (lBooking.IsImported)
								{
									ImportedIDs.Add(lBooking.WebID);
								}
							});
							if (!WebSyncController.NotifyAboutSyncedBookings(ImportedIDs))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebUsers", "Aktualisiere Benutzer auf dem Webserver ..."));
							if (!WebSyncController.UpdateUsers(ProgramInfo.ProgramUser))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebCategories", "Aktualisiere Kategorien auf dem Webserver ..."));
							if (!WebSyncController.UpdateCategories(ProgramInfo.Categories))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebCategoryValues", "Aktualisiere Kategorienwerte auf dem Webserver ..."));
							var CategoryVaules = GetCategoryVaules();
							if (CategoryVaules == null)
							{
								return;
							}
							if (!WebSyncController.UpdateCategoryValues(CategoryVaules))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebBankAccounts", "Aktualisiere Bankkonten auf dem Webserver ..."));
							var BankAccounts = GetBankAccounts();
							if (BankAccounts == null || BankAccounts.Count <= 0)
							{
								return;
							}
							if (!WebSyncController.UpdateBankAccounts(BankAccounts))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebBankAccountValues", "Aktualisiere Bilanzwerte auf dem Webserver ..."));
							var BalanceValues = GetBankAccountBalances(BankAccounts);
							if (BalanceValues == null)
							{
								return;
							}
							if (!WebSyncController.UpdateBankAccountValues(BalanceValues))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebBookingTemplates", "Aktualisiere Vorlagen auf dem Webserver ..."));
							var Templates = GetAllTemplates(ProgramInfo.ProgramUser);
							if (Templates == null)
							{
								return;
							}
							if (!WebSyncController.UpdateBookingTemplatesValues(Templates))
							{
								return;
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebTags", "Aktualisiere Tags auf dem Webserver ..."));
							if (!WebSyncController.UpdateTags(GetAllTags()))
							{
								return;
							}
							// The tag journal is cleared only after the tag upload succeeded, so a
							// failed upload keeps its entries for the next run.
							IUContainer.Resolve<Controller.MetaDatabase>().CleanupJournal("tag");

							// Only when the server settings request it; GetAllBookings then reads
							// the last-sync date from the same settings to choose between a
							// journal and a full sync.
							if (UserWebAppSettings.ContainsKey("sync all bookings") && Convert.ToBoolean(UserWebAppSettings["sync all bookings"]))
							{
								Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebBookings", "Aktualisiere Buchungen auf dem Webserver ..."));
								var AllBookings = GetAllBookings(UserWebAppSettings);
								if (!WebSyncController.UpdateBookings(AllBookings))
								{
									return;
								}
							}

							Application.Current.Dispatcher.Invoke(() => _BusyIndicator.BusyIndicatorText = lng.GetValue("WebSync", "UpdateWebUserSettings", "Aktualisiere allgemeine Einstellungen auf dem Webserver ..."));
							var UserSettings = new WebSyncUserSettings()
							{
								ConsiderOffsetBookings = ProgramSetting.ConsiderOffsetBookings
							};
							// The last step; its result is not checked and nothing follows it.
							WebSyncController.UpdateUserSettings(UserSettings);
						}
					}
					catch (Exception ex)
					{
						Application.Current.Dispatcher.Invoke(() =>
						{
							_BusyIndicator.Close();
							return true;
						});
						App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
					}
					finally
					{
						CanExecuteGetBookingsBtn = true;
						if (_BusyIndicator.IsVisible)
						{
							Application.Current.Dispatcher.Invoke(delegate ()
							{
								_BusyIndicator.Close();
							});
						}
					}
				});
			}
			catch (Exception ex)
			{
				// Covers failures while preparing the run on the UI thread; the task's own errors
				// are handled inside it.
				CanExecuteGetBookingsBtn = true;
				if (_BusyIndicator.IsVisible)
				{
					_BusyIndicator.Close();
				}
				App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
			}
		}
	}
}
