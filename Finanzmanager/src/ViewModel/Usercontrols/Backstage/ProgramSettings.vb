' View model for the program settings page. Almost every property reads its value from
' ProgramSetting, and its setter writes to ProgramSetting and saves the same value under an XML
' settings path through WriteValueToXml, keeping memory and file in step. The constructor
' subscribes to ProgramSetting.PropertyChanged and re-raises each notification under the same
' name, so bindings refresh when a setting changes elsewhere. Colour setters also recolour the
' current month's bookings. The two regular booking options switch each other off, and either
' change reruns regular booking for the current user and rereads all content. ShowTrendline works
' on the XML file alone.
Imports System.IO
Imports Caliburn.Micro
Imports FM.Logging
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Classes.Functions.Converter
Imports Finanzmanager.Controller
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.Model

Namespace Finanzmanager.ViewModel.Usercontrols.Backstage

    Public Class ProgramSettings
        Inherits WorkspaceBase

#Region "Constructor"

        Public Sub New(Name As String)
            MyBase.New(Name)
            ' Notifications from ProgramSetting are forwarded through ProgramSettings_Changed.
            AddHandler ProgramSetting.PropertyChanged, AddressOf ProgramSettings_Changed
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Resolved from the container on every read, so each read gets the languages the reader
        ''' reports at that moment.
        ''' </summary>
        Public ReadOnly Property AvLanguages As Dictionary(Of String, String)
            Get
                Return IUContainer.Resolve(Of ReadLanguageFile).GetContainingLanguages()
            End Get
        End Property

        Public ReadOnly Property Language As String
            Get
                Return ProgramSetting.Language
            End Get
        End Property

        Public ReadOnly Property LanguageFlag As String
            Get
                ' The icon path is built from the language value, so a language named de gives
                ' .../24x24/de.png, and each offered language needs an icon file of that name.
                Return "/Finanzmanager;component/Resources/Icons/MainApplication/24x24/" & ProgramSetting.Language & ".png"
            End Get
        End Property

        Public Property RevenueColor As Windows.Media.SolidColorBrush
            Get
                ' The stored colour is turned into text and parsed back with FromHTML, and every
                ' read builds a new brush.
                Return New Windows.Media.SolidColorBrush(HexCodeToColor.FromHTML(ProgramSetting.RevenueColor.ToString()))
            End Get
            Set(value As Windows.Media.SolidColorBrush)
                ' ProgramSetting is updated before ChangeColor runs, because ChangeColor takes the
                ' booking colours from ProgramSetting.
                ProgramSetting.RevenueColor = value
                ChangeColor()
                WriteValueToXml("Finanzmanager/Settings/ListView/Colors/Revenue", "Value", value.ToString())
            End Set
        End Property

        Public Property ExpenditureColor As Windows.Media.SolidColorBrush
            Get
                ' Same round trip as RevenueColor, applied to the expenditure colour.
                Return New Windows.Media.SolidColorBrush(HexCodeToColor.FromHTML(ProgramSetting.ExpenditureColor.ToString()))
            End Get
            Set(value As Windows.Media.SolidColorBrush)
                ProgramSetting.ExpenditureColor = value
                ChangeColor()
                WriteValueToXml("Finanzmanager/Settings/ListView/Colors/Expenditure", "Value", value.ToString())
            End Set
        End Property

        Public Property AnimateCharts() As Boolean
            Get
                Return ProgramSetting.AnimateCharts
            End Get
            Set(ByVal value As Boolean)
                ProgramSetting.AnimateCharts = value
                WriteValueToXml("Finanzmanager/Settings/Chart/Animation", "IsEnabled", value.ToString())
            End Set
        End Property

        Public Property ChartValueFontSize() As Double
            Get
                Return ProgramSetting.ChartValueFontSize
            End Get
            Set(ByVal value As Double)
                ProgramSetting.ChartValueFontSize = value
                ' Double.ToString uses the current culture, so 12.5 may be written as 12,5.
                WriteValueToXml("Finanzmanager/Settings/Chart/ValueFontSize", "Value", value.ToString())
            End Set
        End Property

        Public Property ExpandAllCategoriesInTreeView() As Boolean
            Get
                Return ProgramSetting.ExpandAllCategoriesInTreeView
            End Get
            Set(ByVal value As Boolean)
                ProgramSetting.ExpandAllCategoriesInTreeView = value
                WriteValueToXml("Finanzmanager/Settings/TreeView", "ExpandAllCategories", value.ToString())
            End Set
        End Property

        Public Property ConsiderPreviousMonthProfit As Boolean
            Get
                Return ProgramSetting.ConsiderPreviousMonthProfit
            End Get
            Set(value As Boolean)
                ProgramSetting.ConsiderPreviousMonthProfit = value
                WriteValueToXml("Finanzmanager/Settings/BankAccount", "ConsiderPreviousMonthProfit", value.ToString())
            End Set
        End Property

        Public Property ExactDaysBooking As Boolean
            Get
                Return ProgramSetting.ExactDaysBooking
            End Get
            Set(value As Boolean)
                ProgramSetting.ExactDaysBooking = value

                ' Turning exact days booking on also turns full range booking off, in memory and
                ' in the file. Turning it off leaves the other option as it is, so these setters
                ' can leave both False but never both True.
                If value = True Then
                    ProgramSetting.BookFullRangeOfRegularBooking = False
                    WriteValueToXml("Finanzmanager/Settings/RegularRecords", "BookFullRange", False.ToString())
                End If

                WriteValueToXml("Finanzmanager/Settings/RegularRecords", "ExactDaysBooking", value.ToString())

                ' Runs only after both flags are stored, so regular bookings are redone under the
                ' new mode, and ReadAll then reloads the changed content.
                IUContainer.Resolve(Of Controller.RegularBooking).CheckAndWriteRegular(ProgramInfo.CurrentUser)
                IUContainer.Resolve(Of ContentReader).ReadAll()
                ' Both names are raised because the other option may have been cleared above.
                OnPropertyChanged("ExactDaysBooking")
                OnPropertyChanged("BookFullRangeOfRegularBooking")
            End Set
        End Property

        Public Property BookFullRangeOfRegularBooking As Boolean
            Get
                Return ProgramSetting.BookFullRangeOfRegularBooking
            End Get
            Set(value As Boolean)
                ProgramSetting.BookFullRangeOfRegularBooking = value

                ' Mirror of ExactDaysBooking: turning full range on clears exact days booking.
                If value = True Then
                    ProgramSetting.ExactDaysBooking = False
                    WriteValueToXml("Finanzmanager/Settings/RegularRecords", "ExactDaysBooking", False.ToString())
                End If

                WriteValueToXml("Finanzmanager/Settings/RegularRecords", "BookFullRange", value.ToString())

                IUContainer.Resolve(Of Controller.RegularBooking).CheckAndWriteRegular(ProgramInfo.CurrentUser)
                IUContainer.Resolve(Of ContentReader).ReadAll()
                OnPropertyChanged("ExactDaysBooking")
                OnPropertyChanged("BookFullRangeOfRegularBooking")
            End Set
        End Property

        Public Property ShowTrendline As Boolean
            Get
                ' True only when the stored text is exactly True, which is what Boolean.ToString
                ' writes. Any other text gives False.
                Return ReadValueFromXml("Finanzmanager/Settings/View/YearPage", "ShowTrendLine") = "True"
            End Get
            Set(value As Boolean)
                ' Only the file is written, and no change notification is raised.
                WriteValueToXml("Finanzmanager/Settings/View/YearPage", "ShowTrendLine", value.ToString())
            End Set
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Reads the language file for the language ProgramSetting reports. On failure it shows a
        ''' message in German and English and returns False.
        ''' </summary>
        Private Function LoadLanguage() As Boolean
            Dim LanguageReader As ReadLanguageFile = IUContainer.Resolve(Of ReadLanguageFile)()
            If Not LanguageReader.Read(LanguageReader.File, IUContainer.Resolve(Of Controller.ProgramSetting)().GetLanguage()) Then
                MsgBox("Fehler beim Laden der Sprachdatei." & vbNewLine & "Error while loading language file.", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True
        End Function

        Private Function ChangeColor() As Boolean
            ' The same Booking objects are changed in place, then gathered into a new list that
            ' replaces ProgramInfo.MonthBookings.
            Dim tmp As New ObservableCollection(Of Booking)

            For Each Entry As Booking In ProgramInfo.MonthBookings
                ' Only the kind Ausgabe counts as expenditure; every other kind gets the revenue
                ' colour and label.
                If Entry.Kind = "Ausgabe" Then
                    Entry.Color = ProgramSetting.ExpenditureColor
                    Entry.KindTranslated = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
                Else
                    Entry.Color = ProgramSetting.RevenueColor
                    Entry.KindTranslated = lng.GetValue("Global", "RevenueItem", "Einnahme")
                End If
                tmp.Add(Entry)
            Next

            ProgramInfo.MonthBookings = tmp.ToList()
            ' The result is True on every path.
            Return True
        End Function

#End Region

#Region "Eventhandler"

        Private Sub ProgramSettings_Changed(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' The name is passed on unchanged, so a ProgramSetting property refreshes a binding
            ' only when a property here has the same name.
            OnPropertyChanged(e.PropertyName)
        End Sub


#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Switching to this page triggers no reload here.
        ''' </summary>
        Public Overrides Sub isSwitchToView()

        End Sub

#End Region

    End Class

End Namespace
