Imports Finanzmanager.ViewModel.Usercontrols
Imports Finanzmanager.Classes.MVVM.EventAggregators
Imports Finanzmanager.Classes.Helper.View
Imports Visifire.Charts
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Namespace Finanzmanager.View.Usercontrols
'''' <summary>
'''' Interaktionslogik für Accounts.xaml
'''' </summary>
Partial Public Class CategoriesPage

	''' <summary>
	''' WithEvents attaches the AnimateChartContainer handler to whatever is assigned here; before
	''' Loaded no events arrive.
	''' </summary>
	Private WithEvents MyViewModel As Global.Finanzmanager.ViewModel.Usercontrols.CategoriesPage

	''' <summary>
	''' Initializes the CategoriesPage
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">An event argument</param>
	Private Sub CategoriesPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

		' Throws if the DataContext is not a ViewModel CategoriesPage; Nothing leaves the handler
		' unattached.
		MyViewModel = Me.DataContext

		Dim mainGridFlyInStoryboard As Storyboard = TryFindResource("UserControlFlyIn")
		If Not IsNothing(mainGridFlyInStoryboard) Then
			mainGridFlyInStoryboard.Begin(Me)
		End If

	End Sub

	''' <summary>
	''' Animates the witdh of the charts
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">An event argument</param>
	''' <remarks>This is not the smoothiest solution, but the animated size
	''' change of the chart Containers messes up the chart sizes</remarks>
	Private Sub AnimateChartSize(sender As Object, e As CustomTypes.EventArgs) Handles MyViewModel.AnimateChartContainer

		' True means the line chart row currently has space and collapses; a Nothing argument
		' counts as False.
		Dim lastChartSpace As Boolean = Convert.ToBoolean(e.EventArgument) ' Dont know if last state

		' ~~~~~~~~~~ Animate the column width of the fines container ~~~~~~~~~~
		Dim fromToDurationAnimation As New GridLengthAnimation()
		' Animate from or to the space
		With fromToDurationAnimation
			' True animates 0.6* to 0*, False 0* to 0.6*; 0.6 matches the row height set in the
			' XAML.
			.From = If(lastChartSpace = True, New GridLength(0.6, GridUnitType.Star), New GridLength(0, GridUnitType.Star))
			.To = If(lastChartSpace = True, New GridLength(0, GridUnitType.Star), New GridLength(0.6, GridUnitType.Star))
			' Zero duration applies the height at once; Completed still fires and turns the pie
			' animations back on.
			.Duration = New System.TimeSpan(0, 0, 0, 0, 0)
			AddHandler .Completed, AddressOf AnimationCompleted
		End With

		' Dont restart too fast
		Dim lastHeigth As GridLength = RowLineChart.Height

		' Animate
		If Not lastHeigth.Equals(fromToDurationAnimation.To) Then

			' Turned back on only in AnimationCompleted; if the row already has the target height
			' nothing is disabled.
			If Not IsNothing(PieChart) Then
				PieChart.AnimatedUpdate = False
				PieChart.AnimationEnabled = False
			End If

			Me.RowLineChart.BeginAnimation(RowDefinition.HeightProperty, fromToDurationAnimation)

		End If
	End Sub

	''' <summary>
	''' Finishes the animation of the height of the LineChartGrid
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">An event argument</param>
	Private Sub AnimationCompleted(sender As Object, e As System.EventArgs)

		'Maximize the Pie Chart
		If Not IsNothing(PieChart) Then
			PieChart.AnimatedUpdate = True
			PieChart.AnimationEnabled = True
		End If

	End Sub

	''' <summary>
	''' Handles the Hyperlink's click and open the Popup
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">AN event argument</param>
	Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)

		popOptionen.IsOpen = True

	End Sub

	''' <summary>
	''' Handles a click on the Show-Button and closes the popup
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">AN event argument</param>
	Private Sub BtnShow_Click(sender As Object, e As RoutedEventArgs) Handles BtnShow.Click

		popOptionen.IsOpen = False

	End Sub

	''' <summary>
	''' Returns the actual piechart
	''' </summary>
	''' <value>Visifire.Charts.Chart</value>
	''' <returns>Visifire.Chart.Chart</returns>
	''' <remarks></remarks>
	Private ReadOnly Property PieChart As Chart
		Get
			' Nothing passes through for callers to check; any other non-Chart content throws.
			Return DirectCast(PieChartControl.Content, Chart)
		End Get
	End Property

End Class
End Namespace
