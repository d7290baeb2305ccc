using Finanzmanager.ViewModel.Control;
using Finanzmanager.Utilities.CustomTypes;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using DevExpress.Xpf.Core;

namespace Finanzmanager.View.Window
{
    /// <summary>
    /// Interaktionslogik für MultipleChoiceBox.xaml
    /// </summary>
    public partial class MultipleChoiceBox : ThemedWindow
    {
        /// <summary>
        /// Constructor for the multiple choice dialog
        /// </summary>
        public MultipleChoiceBox()
        {
            this.InitializeComponent();
            // Buttons are rebuilt whenever the grid's data context changes, so a view model
            // assigned after construction still gets its buttons.
            DynamicButtonGrid.DataContextChanged += new DependencyPropertyChangedEventHandler(DynamicButtonGrid_DataContextChanged);
        }

        /// <summary>
        /// Event handler for button creation, is fired when the window will be loaded and the datacontext will be set
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void DynamicButtonGrid_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Clearing first stops buttons from an earlier view model from staying on screen.
            DynamicButtonGrid.Children.Clear();
            DynamicButtonGrid.RowDefinitions.Clear();
            if (DynamicButtonGrid.DataContext != null)
            {
                // Read property Buttons from VM and InsertButtons
                ObservableCollection<List<MultipleChoiceButton>> vmButtons = null;
                List<KeyValuePair<object, Command>> vmButtonCommands = null;

                // Get ButtonCommands from VM
                System.Reflection.PropertyInfo pininfo = this.DataContext.GetType().GetProperty("ButtonCommands");
                if (pininfo != null)
                {
                    // Maps button identifiers to commands; a button whose identifier has no entry
                    // here is not shown.
                    vmButtonCommands = (List<KeyValuePair<object, Command>>)pininfo.GetValue(this.DataContext, null);
                }

                // Get Buttons from VM
                pininfo = this.DataContext.GetType().GetProperty("Buttons");
                if (pininfo != null)
                {
                    // Each inner list is one row of buttons, in order from top to bottom.
                    vmButtons = (ObservableCollection<List<MultipleChoiceButton>>)pininfo.GetValue(this.DataContext, null);
                }

                // Add Buttons
                InsertButtons(vmButtons, vmButtonCommands);
            }
        }

        /// <summary>
        /// Adds buttons of a multiple choice dialog to the grid
        /// </summary>
        private void InsertButtons(ObservableCollection<List<MultipleChoiceButton>> Buttons, List<KeyValuePair<object, Command>> ButtonCommands)
        {
            // Edit parameter
            List<DockPanel> parentPanels = new List<DockPanel>();
            Orientation ButtonOrientation = Orientation.Horizontal;
            double? TextBoxWidth = null;

            // If either collection is missing no button is created, which leaves an empty grid
            // rather than throwing.
            if (Buttons == null || ButtonCommands == null) { return; } // no data, button can't be created

            // Read Button Orientation from VM
            System.Reflection.PropertyInfo pininfo = this.DataContext.GetType().GetProperty("ButtonOrientation");
            if (pininfo != null)
            {
                // Defaults to Horizontal when the view model has no ButtonOrientation property.
                ButtonOrientation = (Orientation)pininfo.GetValue(this.DataContext, null);
            }

            // Read question field width from VM
            pininfo = this.DataContext.GetType().GetProperty("QuestionFieldWith");
            if (pininfo != null)
            {
                // A null width leaves the question text limited to the widest button row.
                TextBoxWidth = (double?)pininfo.GetValue(this.DataContext, null);
            }

            // Insert one row in grid for each buttonGroup, set grid rows for DockPanels which contain the buttons
            for (int i = 0; i <= Buttons.Count - 1; i++)
            {
                DynamicButtonGrid.RowDefinitions.Add(new RowDefinition());
            }

            // Insert DockPanel and buttons to the grid
            foreach (List<MultipleChoiceButton> ButtonGroup in Buttons)
            {
                // IndexOf returns the first match, so a group that appears twice in the collection
                // is placed in the row of its first occurrence.
                int rowNo = Buttons.IndexOf(ButtonGroup);

                // Create DockPanel
                DockPanel mainPanel = new DockPanel()
                {
                    LastChildFill = (ButtonOrientation == Orientation.Horizontal ? true : false),
                    HorizontalAlignment = HorizontalAlignment.Center
                };
                DynamicButtonGrid.Children.Add(mainPanel);
                Grid.SetRow(mainPanel, rowNo);

                // Save DockPanel in list
                parentPanels.Add(mainPanel);

                // Determine the longest button text
                double ButtonWidth = 0;
                foreach (MultipleChoiceButton button in ButtonGroup)
                {
                    // Measures each label in the window font so that all buttons in a row get the
                    // width of the longest label.
                    FormattedText buttonNameLen = new FormattedText(
                       button.Name,
                       System.Globalization.CultureInfo.CurrentUICulture,
                       FlowDirection.LeftToRight,
                       new Typeface(this.FontFamily, this.FontStyle, this.FontWeight, this.FontStretch),
                       this.FontSize,
                       Brushes.Black);
                    if (buttonNameLen.Width > ButtonWidth) { ButtonWidth = buttonNameLen.Width; }
                }

                // Add button to panel
                foreach (MultipleChoiceButton button in ButtonGroup)
                {
                    // The extra 25 added to the widest label leaves room for padding; for a
                    // 60-wide longest label, every button is at least 85 wide.
                    Button navBtn = new Button()
                    {
                        Margin = button.Margin,
                        MinHeight = button.MinHeight,
                        MinWidth = ButtonWidth + 25,
                        HorizontalAlignment = HorizontalAlignment.Stretch
                    };
                    // A width set on the button itself overrides the width computed from the
                    // labels and aligns the button to the right.
                    if (button.MinWidth != null)
                    {
                        navBtn.MinWidth = Convert.ToDouble(button.MinWidth);
                        navBtn.HorizontalAlignment = HorizontalAlignment.Right;
                    }

                    // Seek Command
                    bool find = false;
                    KeyValuePair<object, Command> buttonCommand = new KeyValuePair<object, Command>();
                    foreach (KeyValuePair<object, Command> kvPair in ButtonCommands)
                    {
                        // Key.Equals throws if a command entry has a null key; the first match
                        // wins, so duplicate keys after it are ignored.
                        if (kvPair.Key.Equals(button.Identifier)) { buttonCommand = kvPair; find = true; break; } // Assign Command to Button
                    }

                    if (find == true)
                    {
                        navBtn.Content = button.Name;
                        navBtn.Command = buttonCommand.Value.Action;
                        navBtn.CommandParameter = buttonCommand.Value.Parameter;

                        // Set button dock
                        DockPanel.SetDock(navBtn, (ButtonOrientation == Orientation.Horizontal ? Dock.Left : Dock.Top));

                        // Add Button to panel
                        mainPanel.Children.Add(navBtn);
                    }
                }

                // If size of the DockPanel changes because of the buttons will be added, the window width will be changed
                mainPanel.SizeChanged += new SizeChangedEventHandler(delegate(Object s, SizeChangedEventArgs e)
                {
                    // The handler re-reads the sizes of all rows so that every row widens to match
                    // the widest one.
                    DockPanel mainPanelsender = (DockPanel)s;

                    // Determine the max width and height of all panels
                    List<Size> sizes = GetButtonPanelSizes();

                    // When a panel is bigger than the actually panel, expand the panel
                    foreach (Size size in sizes)
                    {
                        // If the orientation is horizontal, check the width of the panels to resizing the panel
                        if (ButtonOrientation == Orientation.Horizontal)
                        {
                            if (size.Width > mainPanelsender.ActualWidth) { mainPanelsender.Width = size.Width; }
                        }
                        else if (ButtonOrientation == Orientation.Vertical)
                        {
                            // In vertical layout the taller row still copies the width of the
                            // other row, not its height.
                            if (size.Height > mainPanelsender.ActualHeight) { mainPanelsender.Width = size.Width; }
                        }

                        // Limit the TextBox width to the widest panel if no width is set
                        double maxDockPanelWidth = sizes.Max(lSize => lSize.Width);
                        // Narrows the question text to the widest row only while no fixed width
                        // was supplied.
                        if (TextBoxWidth == null && TxtQuestion.ActualWidth > maxDockPanelWidth)
                        {
                            TxtQuestion.Width = maxDockPanelWidth;
                        }

                        // Set manual TextBox width
                        if (TextBoxWidth.HasValue) { TxtQuestion.Width = TextBoxWidth.Value; }
                    }
                });
            }
        }

        /// <summary>
        /// Return a list of size of each panels
        /// </summary>
        /// <returns></returns>
        private List<Size> GetButtonPanelSizes()
        {
            List<Size> sizes = new List<Size>();
            foreach (object o in DynamicButtonGrid.Children)
            {
                DockPanel sender = o as DockPanel;
                // Only DockPanel children count, so other elements in the grid do not affect the
                // sizes.
                if (sender != null) { sizes.Add(new Size(sender.ActualWidth, sender.ActualHeight)); }
            }
            return sizes;
        }
    }
}
