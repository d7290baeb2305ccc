Imports System.Windows
Imports System.Windows.Media.Animation


Namespace Finanzmanager.View.Usercontrols
Partial Public Class Homepage

	''' <summary>
	''' Initializes the Homepage
	''' </summary>
	''' <param name="sender">Object</param>
	''' <param name="e">An event argument</param>
	Private Sub Homepage_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

		' Without the UserControlFlyIn resource the page shows with no entry animation.
		Dim mainGridFlyInStoryboard As Storyboard = TryFindResource("UserControlFlyIn")
		If Not IsNothing(mainGridFlyInStoryboard) Then
			mainGridFlyInStoryboard.Begin(Me)
		End If


	End Sub
End Class
End Namespace
