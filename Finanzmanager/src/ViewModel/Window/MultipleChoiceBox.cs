/*
 * A dialog view model that shows groups of answer buttons and closes the view once any of them
 * fires, recording that button's parameter in ChoosedButtonTag. ButtonCommands builds a new
 * command per button every time it is read, walking Buttons group by group. A button's
 * IndividualCommand, if present, runs with this view model before the view closes. Changes to the
 * Buttons collection raise a notification named DynamicCommands.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Windows.Controls;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
	public class MultipleChoiceBox : ViewModelBase
	{
		/// <summary>
		/// Null until a button fires; the default path keeps the previous value when the parameter
		/// is null.
		/// </summary>
		private object _ChoosedButtonTag;

		public MultipleChoiceBox(string name, IUnityContainer unityContainer) : base(name, unityContainer)
		{
			CreateCommands();
			_Buttons.CollectionChanged += ButtonsChanged;
		}

		private string _Question = string.Empty;

		private Orientation _ButtonOrientation = Orientation.Vertical;

		private ObservableCollection<List<ViewModel.Control.MultipleChoiceButton>> _Buttons = new ObservableCollection<List<ViewModel.Control.MultipleChoiceButton>>();

		public ObservableCollection<List<ViewModel.Control.MultipleChoiceButton>> Buttons
		{
			get
			{
				return _Buttons;
			}

			set
			{
				// Detaching from the old collection first means its later changes stop raising
				// notifications here, and the new collection is wired the same way the constructor
				// wires the initial one.
				_Buttons.CollectionChanged -= ButtonsChanged;
				_Buttons = value;
				OnPropertyChanged("Buttons");
				_Buttons.CollectionChanged += ButtonsChanged;
			}
		}

		public string Question
		{
			get
			{
				return _Question;
			}

			set
			{
				_Question = value;
				OnPropertyChanged("Question");
			}
		}

		// Attention: does not support NotifyPropertyChanged!!!
		public List<KeyValuePair<object, Command>> ButtonCommands
		{
			get
			{
				return GetDynamicCommands();
			}
		}

		public Orientation ButtonOrientation
		{
			get
			{
				return _ButtonOrientation;
			}

			set
			{
				_ButtonOrientation = value;
				OnPropertyChanged("ButtonOrientation");
			}
		}

		public object ChoosedButtonTag
		{
			get
			{
				return _ChoosedButtonTag;
			}
		}

		public double? QuestionFieldWith { get; set; }

		private void CreateCommands()
		{
			Commands.Clear();
		}

		void ButtonsChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			OnPropertyChanged("DynamicCommands");
		}

		/// <summary>
		/// Used for buttons without an IndividualCommand.
		/// </summary>
		private void CommandFired(object Parameter)
		{
			if (Parameter != null)
			{
				_ChoosedButtonTag = Parameter;
			}

			CloseView = true;
		}

		private List<KeyValuePair<object, Command>> GetDynamicCommands()
		{
			List<KeyValuePair<object, Command>> pairs = new List<KeyValuePair<object, Command>>();

			foreach (List<ViewModel.Control.MultipleChoiceButton> buttonList in Buttons)
			{
				foreach (ViewModel.Control.MultipleChoiceButton ButtonContent in buttonList)
				{
					// The Identifier serves as both the key and the command id. Each read yields
					// fresh Command instances. The individual branch stores the parameter even if
					// it is null, then hands this view model to the callback and closes.
					pairs.Add(new KeyValuePair<object, Command>(ButtonContent.Identifier, new Command(ButtonContent.Identifier, ButtonContent.Name, new RelayCommand(
						ButtonContent.IndividualCommand != null
						? Parameter => { _ChoosedButtonTag = Parameter; ButtonContent.IndividualCommand(this); CloseView = true; }
						: new System.Action<object>(CommandFired)))));
				}
			}

			return pairs;
		}
	}
}
