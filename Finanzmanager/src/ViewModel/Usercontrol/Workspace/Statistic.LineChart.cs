/*
 * Builds the statistic line chart from ChartValues, reacts to clicks on its category points and
 * rebuilds the bank account tree in the same view model. CreateLineChart replaces Chart and adds
 * one or two line series per ChartValues key, depending on SelectedYAxisValueGroup and
 * SelectedYAxisValueType. For category charts, each series routes point clicks to
 * CategoryChartItemClicked, which reads the category ID from the point's Tag, filters
 * ValueBaseBookings and builds CategoryStatisticSummary. CreateBankAccountTreeView reads the check
 * states of the current TrvBankAccounts before replacing it, so earlier selections carry over into
 * the rebuilt tree.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

using Microsoft.Practices.Unity;

using Visifire.Charts;

using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Functions.Converter;
using Finanzmanager.CustomTypes;
using Finanzmanager.Model;
using Finanzmanager.Utilities;
using Finanzmanager.ViewModel.CategoryStatistic;
using Finanzmanager.ViewModel.Control;

using Common = Finanzmanager.Classes.Functions.Common;
using DataPoint = Visifire.Charts.DataPoint;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
	using System.Collections.Generic;
	////////
	///<summary>Display the statistic control of the program in the Workspace.</summary>
	public partial class Statistic : WorkspaceBase
	{
		////////
		/// <summary>Create the chart data in the view object.</summary>
		private void CreateLineChart()
		{
			// WPF chart objects must be created on the dispatcher thread, so a call from another
			// thread queues itself there asynchronously and returns at once.
			if (!Application.Current.Dispatcher.CheckAccess())
			{
				Application.Current.Dispatcher.BeginInvoke(new Action(CreateLineChart));
				return;
			}

			// Any failure while building is shown to the user and passed to the global handler,
			// and Chart keeps whatever was added before the exception.
			try
			{
				// A new Chart replaces the previous one on every call, so series from an earlier
				// selection never remain.
				this.Chart = new Chart();

				// Every series shares these two bindings, so changing ShowChartLegend or
				// ShowChartValueLabels on this object updates the legend and value labels of all
				// series together.
				var lblShowInLegendBinding = new Binding("ShowChartLegend") { Source = this };
				var lblLabelEnabledBinding = new Binding("ShowChartValueLabels") { Source = this };

				//// Titel
				this.Chart.Titles.Add(new Title { Text = "" });

				//// Chart-Eigenschaften
				this.Chart.ToolBarEnabled = false;
				this.Chart.ZoomingEnabled = true;
				this.Chart.IndicatorEnabled = true;
				this.Chart.CornerRadius = new CornerRadius(0);
				this.Chart.Margin = new Thickness(5);
				this.Chart.BorderThickness = new Thickness(1);
				this.Chart.BorderBrush = new SolidColorBrush(HexCodeToColor.FromHTML("#C8C8C8"));
				this.Chart.SmartLabelEnabled = true;
				this.Chart.ShadowEnabled = false;
				this.Chart.View3D = false;
				this.Chart.Theme = "Theme2";
				// Animation follows the program setting, while AnimatedUpdate still animates later
				// value changes.
				this.Chart.AnimationEnabled = ProgramSetting.AnimateCharts;
				this.Chart.AnimatedUpdate = true;
				this.Chart.ToolTips.Add(new ToolTip { Style = (Style)VisifireResources["ToolTipStyle"] });

				//// Werte Y-Achse
				this.Chart.AxesY.Add
				(
					new Axis
					{
						AxisType = AxisTypes.Primary,
						Suffix = Common.CurrencySigns,
						Title = "",
						Grids = new ChartGridCollection
							{
								new ChartGrid { InterlacedColor = new SolidColorBrush(HexCodeToColor.FromHTML("#f5f9fa"))}
							}
					}
				);

				//// Werte X-Achse
				if (this.SelectedValueInterval == EValueInterval.Year)
				{
					// Year and month intervals use date-based axes with one label per period.
					this.Chart.AxesX.Add(new Axis { IntervalType = IntervalTypes.Years, Interval = 1, ValueFormatString = "yyyy" });
				}
				else if (this.SelectedValueInterval == EValueInterval.Month)
				{
					this.Chart.AxesX.Add(new Axis { IntervalType = IntervalTypes.Months, Interval = 1, ValueFormatString = "MMM yyyy" });
				}
				else if (this.SelectedValueInterval == EValueInterval.Quarter)
				{
					// Quarters use a plain numeric axis; its labels come from the AxisXLabel
					// mapping added per series below. An interval other than these three adds no X
					// axis.
					this.Chart.AxesX.Add(new Axis { IntervalType = IntervalTypes.Number, Interval = 1 });
				}

				// Each key in ChartValues becomes its own line, with that key's list of chart
				// values as the data source.
				foreach (var lKey in this.ChartValues.Keys)
				{
					//// Serien-Eigenschaften
					var lDataSeries = new DataSeries
					{
						RenderAs = RenderAs.Line,
						MarkerScale = 1.2,
						IncludeDataPointsInLegend = false,
						DataSource = this.ChartValues[lKey],
						SelectionEnabled = (this.SelectedYAxisValueGroup == VG_CATEGORIES)
					};

					// This binding has no explicit source, so the path is resolved against the
					// series' data context.
					lDataSeries.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");

					// XValue, Tag and Name are mapped for every series; CategoryChartItemClicked
					// later reads Tag as the category ID.
					lDataSeries.DataMappings.Add(new DataMapping { MemberName = "XValue", Path = "XValue" });
					lDataSeries.DataMappings.Add(new DataMapping { MemberName = "Tag", Path = "Tag" });
					lDataSeries.DataMappings.Add(new DataMapping { MemberName = "Name", Path = "Name" });

					lDataSeries.SetBinding(DataSeries.LabelEnabledProperty, lblLabelEnabledBinding);

					// Numeric quarter X values need a text label on the axis.
					if (this.SelectedValueInterval == EValueInterval.Quarter) lDataSeries.DataMappings.Add(new DataMapping { MemberName = "AxisXLabel", Path = "AxisXLabel" });

					switch (this.SelectedYAxisValueGroup)
					{
						// Balance series are always added, even when every value is zero, and use
						// the key as the legend text.
						case VG_BANK_ACCOUNT_BALANCES:
							lDataSeries.SetBinding(DataSeries.ShowInLegendProperty, lblShowInLegendBinding);
							lDataSeries.LegendText = lKey; // Nicht lngDict["Global"], da alles bereits in der Sprache geschrieben wird, dass beim Start des Programms geladen wird
							lDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "YValue" });
							lDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelText", Path = "YLabelText" });
							lDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "ToolTipText" });
							this.Chart.Series.Add(lDataSeries);
							break;
						// The category group and the combined revenue/expenditure group share one
						// path; the value type decides whether YValue or Y2Value is plotted.
						case VG_CATEGORIES:
						case "Revenue/Expenditure":
							switch (this.SelectedYAxisValueType)
							{
								// For the "Revenue/Expenditure" type this first series plots
								// revenue, and the expenditure line is added after the switch.
								case "Revenue/Expenditure":
								case VT_REVENUE:
									if (this.SelectedYAxisValueGroup == "Revenue/Expenditure") lDataSeries.Color = new SolidColorBrush(Colors.LimeGreen);
									lDataSeries.SetBinding(DataSeries.ShowInLegendProperty, lblShowInLegendBinding);
									// The combined group uses a localized legend text, while the
									// category group uses the key, which is the category name.
									lDataSeries.LegendText = this.SelectedYAxisValueGroup == "Revenue/Expenditure" ? Convert.ToString(this.lng.GetValue("Global", "LabelRevenue", "Einnahmen")) : lKey;
									lDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "YValue" });
									lDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelText", Path = "YLabelText" });
									lDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "ToolTipText" });
									// In category charts a point is enabled only when its revenue
									// is not zero.
									if (this.SelectedYAxisValueGroup == VG_CATEGORIES) lDataSeries.DataMappings.Add(new DataMapping { MemberName = "Enabled", Path = "IsYValueNotZero" });
									// A series is added only if at least one point is non-zero.
									// For example, a key whose YValues are all 0 produces no line.
									if (this.ChartValues[lKey].FindAll(lChartValue => lChartValue.YValue != decimal.Zero).Count() > 0) this.Chart.Series.Add(lDataSeries);

									break;
								case VT_EXPENDITURE:
									if (this.SelectedYAxisValueGroup == "Revenue/Expenditure") lDataSeries.Color = new SolidColorBrush(Colors.IndianRed);
									lDataSeries.SetBinding(DataSeries.ShowInLegendProperty, lblShowInLegendBinding);
									if (this.SelectedYAxisValueGroup == VG_CATEGORIES) lDataSeries.LegendText = lKey;
									// Expenditure lines plot the second value set: Y2Value,
									// Y2LabelText and ToolTipText2.
									lDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "Y2Value" });
									lDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelText", Path = "Y2LabelText" });
									lDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "ToolTipText2" });
									if (this.SelectedYAxisValueGroup == "Revenue/Expenditure") lDataSeries.LegendText = Convert.ToString(this.lng.GetValue("Global", "LabelExpenditure", "Ausgaben"));
									else lDataSeries.LegendText = lKey;
									if (this.ChartValues[lKey].FindAll(lChartValue => lChartValue.Y2Value != decimal.Zero).Count() > 0) this.Chart.Series.Add(lDataSeries);

									break;
							}
							// Only category charts react to clicks. The handler is attached even
							// when the series was skipped for having only zero values.
							if (this.SelectedYAxisValueGroup == VG_CATEGORIES) lDataSeries.MouseLeftButtonUp += this.CategoryChartItemClicked;
							break;
					}

					// With the "Revenue/Expenditure" type, outside balance mode, each key gets a
					// second series for expenditure, so one key can produce two lines.
					if (this.SelectedYAxisValueGroup != VG_BANK_ACCOUNT_BALANCES && this.SelectedYAxisValueType == "Revenue/Expenditure")
					{
						lDataSeries = new DataSeries()
						{
							RenderAs = RenderAs.Line,
							MarkerScale = 1.2,
							DataSource = this.ChartValues[lKey],
							IncludeDataPointsInLegend = false,
							SelectionEnabled = (this.SelectedYAxisValueGroup == VG_CATEGORIES),
						};

						lDataSeries.SetBinding(DataSeries.LabelFontSizeProperty, "ProgramSetting.ChartValueFontSize");

						lDataSeries.DataMappings.Add(new DataMapping { MemberName = "XValue", Path = "XValue" });
						lDataSeries.DataMappings.Add(new DataMapping { MemberName = "YValue", Path = "Y2Value" });
						lDataSeries.DataMappings.Add(new DataMapping { MemberName = "ToolTipText", Path = "ToolTipText2" });
						lDataSeries.DataMappings.Add(new DataMapping { MemberName = "Tag", Path = "Tag" });
						lDataSeries.DataMappings.Add(new DataMapping { MemberName = "Name", Path = "Name" });
						lDataSeries.DataMappings.Add(new DataMapping { MemberName = "LabelText", Path = "Y2LabelText" });
						lDataSeries.SetBinding(DataSeries.ShowInLegendProperty, lblShowInLegendBinding);
						lDataSeries.SetBinding(DataSeries.LabelEnabledProperty, lblLabelEnabledBinding);

						// In the combined group revenue is drawn green and expenditure red;
						// category lines keep the theme colours.
						if (this.SelectedYAxisValueGroup == "Revenue/Expenditure") lDataSeries.Color = new SolidColorBrush(Colors.IndianRed);

						if (this.SelectedYAxisValueGroup == "Revenue/Expenditure") lDataSeries.LegendText = Convert.ToString(this.lng.GetValue("Global", "LabelExpenditure", "Ausgaben"));
						else lDataSeries.LegendText = lKey;

						if (this.SelectedYAxisValueGroup == VG_CATEGORIES) lDataSeries.MouseLeftButtonUp += this.CategoryChartItemClicked;

						// As with revenue, the expenditure line is skipped when every Y2Value is
						// zero.
						if (this.ChartValues[lKey].FindAll(lChartValue => lChartValue.Y2Value != decimal.Zero).Count() > 0) this.Chart.Series.Add(lDataSeries);
					}
				}
			}
			catch (Exception ex)
			{
				// The localized message is followed by the exception text, then the wrapped
				// exception goes to the global handler.
				App.ShowMsgBox(this.lng.GetValue("Statistic", "CreateChartError", "Beim Erstellen des Diagrammes ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
				App.GlobalExceptionHandler(Common.CreateNewException("Sub [CreateLineChart]", ex), true);
			}
		}

		/// <summary>Called after a data point in the chart was clicked on</summary>
		private void CategoryChartItemClicked(object sender, MouseButtonEventArgs e)
		{
			try
			{
				// The sender is expected to be the clicked DataPoint; anything else is ignored.
				if (sender == null) return;

				var lDataPoint = sender as DataPoint;

				if (lDataPoint == null) return;

				// Only the clicked point stays exploded: every other point in every series of the
				// same chart is reset below.
				lDataPoint.Exploded = true;

				if (lDataPoint.Chart != null && lDataPoint.Chart is Chart chart && chart.Series != null)
				{
					chart.Series.ForEach(lSeries =>
					{
						lSeries.DataPoints.ForEach(lDataPoint2 =>
						{
							if (!lDataPoint.Equals(lDataPoint2)) lDataPoint2.Exploded = false;
						});
					});
				}

				// Tag holds the category ID taken from the ChartValue, and an ID with no matching
				// category ends the handler.
				var lCategory = ProgramInfo.Categories.Find(lCategory2 => lCategory2.ID == Convert.ToInt32(lDataPoint.Tag));
				if (lCategory == null) return;

				ObservableCollection<Booking> FilteredBookings = new ObservableCollection<Booking>();
				// The list starts with the clicked category. When SummarizeCategories is set, the
				// children of the matching HierarchicalCategories entry are added, so their
				// bookings are included too.
				var lAllowedCategoryIDs = new List<int> { Convert.ToInt32(lDataPoint.Tag) };

				ProgramInfo.HierarchicalCategories.ForEach(lCategory2 =>
				{
					if (lCategory2.ID == Convert.ToInt32(lDataPoint.Tag))
					{
						lCategory2.Children.ForEach(lChild =>
						{
							if (SummarizeCategories) lAllowedCategoryIDs.Add(lChild.ID);
						});
					}
				});

				if (lAllowedCategoryIDs.Count > 0)
				{
					// Only bookings whose category is in the list are kept; bookings without a
					// category are skipped.
					foreach (var lBooking in this.ValueBaseBookings)
					{
						if (lBooking.Category != null && lAllowedCategoryIDs.Contains(lBooking.Category.ID)) FilteredBookings.Add(lBooking);
					}

					// The point's data context is the ChartValue bound through DataSource, and it
					// is passed on to the summary.
					var lChartValue = lDataPoint.DataContext as ChartValue;

					// Whenever the chart type is Pie, the summary covers the whole From–Until
					// range without a single period.
					if (this.CalculateUntil.Year == this.CalculateFrom.Year && this.CalculateUntil.Month == this.CalculateFrom.Month && this.SelectedChartType == "Pie" ||
						this.SelectedChartType == "Pie")
					{
						CategoryStatisticSummary = new Summary(lChartValue, lngDict["Statistic"], this.CalculateFrom, this.CalculateUntil);
					}
					else
					{
						// Year and quarter summaries are created only with a valid license.
						// Otherwise CategoryStatisticSummary is not reassigned and keeps its
						// previous value.
						switch (this.SelectedValueInterval)
						{
							case EValueInterval.Year:
								if (ProgramSetting.HasValidLicense)
									this.CategoryStatisticSummary = new Summary(lChartValue, lngDict["Statistic"], this.CalculateFrom, this.CalculateUntil, Convert.ToDateTime(lDataPoint.XValue).Year);
								break;
							case EValueInterval.Quarter:
								if (ProgramSetting.HasValidLicense)
								{
									// The quarter number is turned into a month offset from
									// CalculateFrom. For example, XValue 3 gives 3*3-2 = 7, so the
									// year and quarter are read from CalculateFrom plus seven
									// months.
									var lQuarterRange = Convert.ToInt32(lDataPoint.XValue) * 3 - 2;

									var lYear = this.CalculateFrom.AddMonths(lQuarterRange).Year;
									var lQuarter = Utilities.Common.GetQuarter(this.CalculateFrom.AddMonths(lQuarterRange));

									CategoryStatisticSummary = new Summary(lChartValue, lngDict["Statistic"], this.CalculateFrom, this.CalculateUntil, new KeyValuePair<int, int>(lQuarter, lYear));
								}
								break;
							case EValueInterval.Month:
								var lDate = Convert.ToDateTime(lDataPoint.XValue);
								if (this.SelectedValueInterval != EValueInterval.Month) lDate = new DateTime(this.CalculateFrom.Year, this.CalculateFrom.Month, 1);

								CategoryStatisticSummary = new Summary(lChartValue, lngDict["Statistic"], this.CalculateFrom, this.CalculateUntil, lDate);
								break;
						}
					}

					// The filtered bookings are attached to whichever summary exists at this
					// point.
					if (CategoryStatisticSummary != null) CategoryStatisticSummary.Bookings = FilteredBookings;
				}
			}
			catch (Exception ex)
			{
				App.ShowMsgBox(this.lng.GetValue("Statistic", "ChartItemClickError", "Beim Berechnen der Werte für die gewählte Kategorie ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
				App.GlobalExceptionHandler(Common.CreateNewException("Sub [CategoryChartItemClicked]", ex), true);
			}
		}

		/// <summary>Creates the bank account tree view.</summary>
		private void CreateBankAccountTreeView(bool InitialSelectTreeItems)
		{
			// This suppresses TreeItemCheckChanged while nodes are created and their check states
			// set. It is reset at the end.
			_PreventEventCheckedChanged = true;

			// Only users checked in the user tree get nodes here.
			var SelectedUser = GetTrvSelectedIds(TrvUsers, false);

			var lRoot = new TreeItem(lng.GetValue("Global", "Account", "Konto"), false)
			{
				Tag = "0",
				IsExpanded = true,
				IsChecked = InitialSelectTreeItems,
			};

			// The current user is always allowed, and other users only if they don't hide their
			// data and have no password. The result is then narrowed to the checked users.
			var AllowedUser = ProgramInfo.ProgramUser.FindAll(lUser => ProgramInfo.CurrentUser.ID == lUser.ID || (!lUser.HideMyData && string.IsNullOrEmpty(lUser.Password)));
			AllowedUser = AllowedUser.FindAll(lUser => SelectedUser.Contains(lUser.ID));

			// Bank accounts come from the Unity container's data access and are limited to
			// accounts owned by allowed users.
			var AllBankAccounts = IUContainer.Resolve<DataAccess.Main>().BankAccount.GetAll();
			AllBankAccounts = AllBankAccounts.FindAll(lBankAccount => AllowedUser.Contains(lBankAccount.User));

			// ID -3 marks a pseudo account for bookings without a bank account assignment.
			var NoBankAccount = new BankAccount { ID = -3, Name = lng.GetValue("Global", "WithoutBankAccount", "Ohne Kontozuweisung") };

			foreach (var AllowedUser2 in AllowedUser)
			{
				// The "Name#ID" tag identifies the same user node in the old tree, so its earlier
				// check states can be read.
				var Tag = $"{AllowedUser2.Name}#{AllowedUser2.ID}";

				var lUserNode = new TreeItem(AllowedUser2.Name, false)
				{
					Tag = Tag,
					IsExpanded = true,
					IsChecked = InitialSelectTreeItems,
					DataContext = AllowedUser2,
				};

				var lUserNodeReference = TreeItem.FindByProperty("Tag", Tag, TrvBankAccounts, false);
				// A user with no node in the old tree gets an empty list, so only
				// InitialSelectTreeItems decides the check states.
				var lSelectedTrvItems = lUserNodeReference == null ? new List<int>() : this.GetTrvSelectedIds(lUserNodeReference.Children, true);

				if (SelectedYAxisValueGroup == VG_BANK_ACCOUNT_BALANCES)
				{
					// On an initial selection the balance node is checked only for the current
					// user. It also stays checked if the balance or no-account node was checked
					// before, which carries selections over when switching groups.
					lUserNode.Children.Add(new TreeItem(lng.GetValue("Global", "Balance", "Bilanz"), false)
					{
						DataContext = ProgramInfo.BalanceAccount,
						Tag = ProgramInfo.BalanceAccount.ID.ToString(),
						IsChecked = (InitialSelectTreeItems && AllowedUser2.ID == ProgramInfo.CurrentUser.ID) || lSelectedTrvItems.Contains(ProgramInfo.BalanceAccount.ID)
								|| lSelectedTrvItems.Contains(NoBankAccount.ID)
					});
				}

				// After filtering to this user, grouping by user yields at most one group.
				foreach (var lBankAccount in from lBankAccount in AllBankAccounts
											 where lBankAccount.User.Equals(AllowedUser2)
											 group lBankAccount by lBankAccount.User)
				{
					// Inactive accounts go under a collapsed subnode that is added only if it gets
					// children.
					var lInactiveBankAccountsNode = new TreeItem(lng.GetValue("Global", "DeactivatedBankAccounts", "inaktive"), false)
					{
						Tag = "0",
						IsExpanded = false,
						IsChecked = false,
					};

					foreach (var lBankAccount2 in lBankAccount)
					{
						// An initial selection checks only active accounts, and any account stays
						// checked if it was checked in the old tree.
						var lChecked = (lBankAccount2.IsActive && InitialSelectTreeItems) || lSelectedTrvItems.Contains(lBankAccount2.ID);

						var lBankAccountNode = new TreeItem(lBankAccount2.Name, false)
						{
							Tag = lBankAccount2.ID.ToString(),
							IsChecked = lChecked,
							DataContext = lBankAccount2
						};

						if (lBankAccount2.IsActive) lUserNode.Children.Add(lBankAccountNode);
						else lInactiveBankAccountsNode.Children.Add(lBankAccountNode);
					}

					if (lInactiveBankAccountsNode.Children.Count > 0)
					{
						lUserNode.Children.Add(lInactiveBankAccountsNode);
						// The subnode's check state is derived from its children once they are all
						// added.
						lInactiveBankAccountsNode.VerifyCheckStateAccordingToChilds();
					}
				}

				if (SelectedYAxisValueGroup != VG_BANK_ACCOUNT_BALANCES)
				{
					// Outside balance mode each user gets a node for bookings without a bank
					// account. It is checked like the balance node, or when ID -2 was checked
					// before.
					lUserNode.Children.Add(new TreeItem(NoBankAccount.Name, false)
					{
						Tag = NoBankAccount.ID.ToString(),
						DataContext = NoBankAccount,
						IsChecked = (InitialSelectTreeItems && AllowedUser2.ID == ProgramInfo.CurrentUser.ID) || lSelectedTrvItems.Contains(NoBankAccount.ID) || lSelectedTrvItems.Contains(-2)
					});
				}

				// Parent check states are derived bottom-up, first for the user node and then for
				// the root.
				lUserNode.VerifyCheckStateAccordingToChilds();
				lRoot.Children.Add(lUserNode);
			}

			lRoot.VerifyCheckStateAccordingToChilds();
			lRoot.Initialize();
			// The CheckedChanged handler is bound only after all states are set, so building the
			// tree raises no handler calls.
			lRoot.BindEvent(this, nameof(TreeItem.CheckedChanged), TreeItemCheckChanged, true);

			// The old tree is cleared only here, after its check states were read above.
			this.TrvBankAccounts.Clear();
			this.TrvBankAccounts.Add(lRoot);

			_PreventEventCheckedChanged = false;
		}
	}
}
