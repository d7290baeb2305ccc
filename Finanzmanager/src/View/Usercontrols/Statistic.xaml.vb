#Region "Imports"

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports Finanzmanager.Resources.Localization
Imports Finanzmanager.Classes
Imports System.Windows.Data

#End Region

Namespace Finanzmanager.View.Usercontrols

    Public Class Statistic

#Region "Declarations"

        ''' <summary>
        ''' Sagt aus, ob es sich um einen Onload handelt
        ''' </summary>
        Private _isOnload As Boolean = False

        ''' <summary>
        ''' Muss rein- oder rausgefahren werden.
        ''' </summary>
        Private _MoveToSmall As Boolean = True

        ''' <summary>
        ''' True only while the panel is open from hovering; the next mouse leave collapses it
        ''' again.
        ''' </summary>
        Private _MustWhileMouseLeaveMoveBack As Boolean = False

        Private _OptionColumnGlA As New Helper.View.GridLengthAnimation()

        Private _InfoRowGlA As New Helper.View.GridLengthAnimation()

        Private _VM As ViewModel.Usercontrols.Statistic

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Statistic" /> class.
        ''' </summary>
        Sub New()

            'Variable um zu sehen ob es sich um einen Onload handlet
            _isOnload = True

            InitializeComponent()
            'fügen sie hier die App einenstellungen hinzu

            'info area wird versteckt
            InfoArea.Height = New GridLength(0)

        End Sub

#End Region

#Region "Events and commands"

        Private Sub Statistic_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            'Bei Daten Kontext Änderung
            _VM = TryCast(DataContext, ViewModel.Usercontrols.Statistic)
            ' Applies the configured initial auto-hide state without saving it; before Loaded this
            ' snaps instantly because the duration is zero.
            ChangeSettingPanelWidth(Nothing, False)
        End Sub

        Private Sub Statistic_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

            _isOnload = False

            'Animation beim Start
            Dim sb As Storyboard

            sb = TryFindResource("UserControlFlyIn")
            If (Not IsNothing(sb)) Then
                sb.Begin(Me)
            End If

        End Sub

        Private Sub BtnExpandCollapse_Click(sender As Object, e As RoutedEventArgs) Handles BtnExpandCollapse.Click
            If _MustWhileMouseLeaveMoveBack = False Then
                ' ''click butten to show or unshow
                ChangeSettingPanelWidth(_MoveToSmall)
            Else
                ''if mouse move out from opened setting panel, set panel into initial setting
                ChangeSettingPanelWidth(Not _MoveToSmall)

                ' The hover already expanded the panel, so the call above normally leaves the
                ' width unchanged and only records "Docked"; clearing the flag stops the mouse
                ' leave from collapsing it.
                If _MoveToSmall = True Then _MustWhileMouseLeaveMoveBack = False
            End If
        End Sub

        ''' <summary>
        ''' Animates the size of the setting panel
        ''' </summary>
        ''' <param name="MoveToSmall">False to expand ; True to collapse.</param>
        ''' <param name="SaveState"></param>
        Private Sub ChangeSettingPanelWidth(Optional ByVal MoveToSmall As Boolean? = Nothing, Optional ByVal SaveState As Boolean = True)
            Try
                ' There is nothing to read settings from yet; the DataContextChanged handler calls
                ' this again once a context is set.
                If IsNothing(DataContext) Then
                    Return
                End If

                'Falls eine Beliebiger VM gespeichrt ist
                If IsNothing(_VM) = False Then
                    If MoveToSmall Is Nothing Then
                        'Falls keine parameter übergeben wird, lade mir das Einstellungs-Objekt Automatisches Einrollen
                        MoveToSmall = _VM.ProgramSetting.InitialAutoHide
                    End If

                    'Sie falls der state gespeichert werden soll
                    If SaveState Then
                        If IsNothing(_VM) = False Then
                            'Falls die VM nicht NOTHING ist übertrage den ausgeführten Änderung
                            _VM.DockablePaneStateChanged = If(_MustWhileMouseLeaveMoveBack = False, "AutoHide", "Docked")
                        End If
                    End If

                    ' False expands from 22 to 285 pixels, True collapses from 285 to 22.
                    _OptionColumnGlA.From = If(MoveToSmall = Not (True), New GridLength(22, GridUnitType.Pixel), New GridLength(285, GridUnitType.Pixel))
                    _OptionColumnGlA.To = If(MoveToSmall = Not (True), New GridLength(285, GridUnitType.Pixel), New GridLength(22, GridUnitType.Pixel))
                    _OptionColumnGlA.Duration = If(_isOnload = False, New TimeSpan(0, 0, 0, 0, 145), New TimeSpan(0, 0, 0, 0, 0))

                    ' Skips when the column already has the target width, so no handler is
                    ' attached and the stored direction stays as it is.
                    If GrdSettings.Width.Value.Equals(_OptionColumnGlA.To.Value) = False Then
                        'verhindert während der animation die ausführung eines commandos
                        If _isOnload = False Then
                            ' Navigation stays disabled until OptionGridLengthAnimation_Completed,
                            ' so mouse enter and leave ignore the panel while it moves.
                            Navigation.IsHitTestVisible = False
                        End If

                        'Die Funktion OptionGridLengthAnimation_Completed wird beim öffnen des Settings Grids aufgerufen
                        AddHandler _OptionColumnGlA.Completed, AddressOf OptionGridLengthAnimation_Completed

                        'Befehl zum animieren des Grids
                        GrdSettings.BeginAnimation(ColumnDefinition.WidthProperty, _OptionColumnGlA)

                        'Variable um den änderungszustand festzu halten
                        _MoveToSmall = Not Convert.ToBoolean(MoveToSmall)
                    End If
                End If

            Catch ex As Exception

            End Try

        End Sub

        Private Sub OptionGridLengthAnimation_Completed(Sender As Object, e As EventArgs)
            'Entfehrnet die Verknüpfung und lasst die ausführung wieder zu

            Navigation.IsHitTestVisible = True

            ' The animation object is reused, so the handler must be detached or another copy
            ' would be attached on each run.
            RemoveHandler _OptionColumnGlA.Completed, AddressOf OptionGridLengthAnimation_Completed
        End Sub

        Private Sub BrdSettings_MouseEnter(sender As Object, e As MouseEventArgs) Handles BrdSettings.MouseEnter

            Try

                'wenn eingerollt, wird beim bewegen der Maus das Einstellungsmenü ausgerollt
                If Navigation.IsHitTestVisible AndAlso _MoveToSmall = False Then
                    ' _MoveToSmall is False while collapsed, so this expands; the state is not
                    ' saved because the opening is temporary.
                    ChangeSettingPanelWidth(_MoveToSmall, False)
                    _MustWhileMouseLeaveMoveBack = True
                End If

            Catch ex As Exception

            End Try

        End Sub

        Private Sub BrdSettings_MouseLeave(sender As Object, e As MouseEventArgs) Handles BrdSettings.MouseLeave

            Try

                'wenn ausgerollt, wird beim verlassen der Maus das Einstellungsmenü eingerollt
                If Navigation.IsHitTestVisible AndAlso _MustWhileMouseLeaveMoveBack = True Then
                    ChangeSettingPanelWidth(_MoveToSmall, False)
                    _MustWhileMouseLeaveMoveBack = False
                End If

            Catch ex As Exception

            End Try

        End Sub

        Private Sub InfoArea_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            'Hier wird es behandelt falls der Infobereich nach oben ausfahrt um das Fenster zu ändern
            _InfoRowGlA.From = If(IsNothing(e.NewValue) = True, New GridLength(0.4, GridUnitType.Star), New GridLength(0, GridUnitType.Star))
            _InfoRowGlA.To = If(IsNothing(e.NewValue) = True, New GridLength(0, GridUnitType.Star), New GridLength(0.4, GridUnitType.Star))
            _InfoRowGlA.Duration = New TimeSpan(0, 0, 0, 0, 145)

            If InfoArea.Height.Value.Equals(_InfoRowGlA.To.Value) = False Then

                'Die Funktion InfoGridLengthAnimation_Completed wird beim Ausrollen aufgerufen
                AddHandler _InfoRowGlA.Completed, AddressOf InfoGridLengthAnimation_Completed

                'Befehl zum animieren des Grids
                InfoArea.BeginAnimation(RowDefinition.HeightProperty, _InfoRowGlA)

            End If
        End Sub

        Private Sub InfoGridLengthAnimation_Completed(Sender As Object, e As EventArgs)
            'Entfehrnet die Verknüpfung
            RemoveHandler _InfoRowGlA.Completed, AddressOf InfoGridLengthAnimation_Completed

        End Sub

        Private Sub TextBox_KeyUp(sender As Object, e As KeyEventArgs)

            If e.Key <> Key.Enter Then
                Return
            End If

            ' Enter commits the text to the source at once rather than waiting for the binding's
            ' own trigger.
            Dim be As BindingExpression = CType(sender, TextBox).GetBindingExpression(TextBox.TextProperty)

            If IsNothing(be) = False Then
                be.UpdateSource()
            End If

        End Sub

#End Region

    End Class

End Namespace
