Imports System.Collections.ObjectModel
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Datenbank.Content
Imports Finanzmanager.PrivateTypes.Class

Namespace Finanzmanager.Data.Reader
    ''' <summary>
    ''' Reads what the pages show from the database into the program infos of the repository: the
    ''' years (year tables), the categories (global ones and the active user's own), the active
    ''' user's templates and entries of the selected month, and the income and expense totals of
    ''' each month of the selected year (all users). At program start the current month gets the
    ''' recurring entries of the active user once, while it has no entry of this user yet.
    ''' </summary>
    Public Class ContentReader

        <Dependency>
        Public Property IUContainer As IUnityContainer

        ''' <param name="ReportProgress">True: ProgrammInfos.ReadProgress follows the reading steps (0 to 100).</param>
        Public Sub ReadAll(Optional ReportProgress As Boolean = False)
            Try
                Dim Repository As Repositories.Repository = IUContainer.Resolve(Of Repositories.Repository)()
                Dim Infos As ProgrammInfos = Repository.ProgrammInfos
                Dim Connection As String = Repository.Datenbank.Connection
                Dim User As User = Infos.AktiverUser

                SetProgress(ReportProgress, Infos, 0)
                Dim YearTables = IUContainer.Resolve(Of Datenbank.General.Datenbank)().GetYearTables(Connection)
                If Not IsNothing(YearTables) Then
                    Infos.JahreInDatenbank = YearTables.ConvertAll(Function(Table) Table.Name)
                End If
                If String.IsNullOrEmpty(Infos.AusgewähltesJahr) Then
                    Infos.AusgewähltesJahr = CStr(Now.Year)
                    Infos.AusgwählterMonat = CByte(Now.Month)
                End If

                If Infos.IsProgrammStart Then
                    Infos.IsProgrammStart = False
                    If Infos.JahreInDatenbank.Contains(CStr(Now.Year)) AndAlso
                       Not IUContainer.Resolve(Of MonatPrüfen)().MonatHatEintrag(Connection, CStr(Now.Month), CStr(Now.Year), User.ID) Then
                        IUContainer.Resolve(Of Laufendes)().LaufendesInMonatÜbernehmen(Connection, User, CByte(Now.Month), CStr(Now.Year))
                    End If
                End If
                SetProgress(ReportProgress, Infos, 20)

                Dim Categories As Kategorien = IUContainer.Resolve(Of Kategorien)()
                Infos.GlobaleKategorien = New ObservableCollection(Of Category)(Categories.GetAll(Connection).FindAll(Function(Item) Item.isGlobal))
                Infos.PrivateKategorien = New ObservableCollection(Of Category)(Categories.GetForUser(Connection, User).FindAll(Function(Item) Not Item.isGlobal))
                SetProgress(ReportProgress, Infos, 40)

                Infos.Vorlagen = New ObservableCollection(Of Record)(IUContainer.Resolve(Of Vorlagen)().GetTemplates(Connection, User))
                SetProgress(ReportProgress, Infos, 60)

                Dim YearRecords As New List(Of Record)
                If Infos.JahreInDatenbank.Contains(Infos.AusgewähltesJahr) Then
                    YearRecords = IUContainer.Resolve(Of MonatLesen)().GetYearContent(Connection, Infos.AusgewähltesJahr)
                End If
                Dim MonthRecords = YearRecords.FindAll(Function(Item) Item.Monat = Infos.AusgwählterMonat AndAlso Item.UserID = User.ID)
                For Each Item In MonthRecords
                    If Item.Art = Funktionen.Allgemeines.Ausgabe Then
                        Item.Farbe = Repository.Settings.AusgabenFarbe
                        Item.ArtÜbersetzt = IUContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)().GetValue("Global", "ExpenditureItem", "Ausgabe")
                    Else
                        Item.Farbe = Repository.Settings.EinnahmenFarbe
                        Item.ArtÜbersetzt = IUContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)().GetValue("Global", "RevenueItem", "Einnahme")
                    End If
                Next
                Infos.Monatsdatensätze = New ObservableCollection(Of Record)(MonthRecords)
                SetProgress(ReportProgress, Infos, 80)

                Infos.GesamtEinAusWerteJahrAllUser = GetMonthTotals(YearRecords)
                SetProgress(ReportProgress, Infos, 100)
            Catch ex As Exception
                Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class [ContentReader] Sub [ReadAll]", ex))
            End Try
        End Sub

        ''' <summary>
        ''' One total per month that has entries, in month order. Art "Ausgabe" is an expense, every
        ''' other entry income; Typ "Fixkosten"/"Fixbezüge" also counts into the fixed totals.
        ''' </summary>
        Public Shared Function GetMonthTotals(Records As List(Of Record)) As Dictionary(Of Byte, MonthTotal)
            Dim Totals As New Dictionary(Of Byte, MonthTotal)
            For Each Item In Records.OrderBy(Function(Entry) Entry.Monat)
                If Not Totals.ContainsKey(Item.Monat) Then Totals.Add(Item.Monat, New MonthTotal)
                With Totals(Item.Monat)
                    If Item.Art = Funktionen.Allgemeines.Ausgabe Then
                        .Ausgaben += Item.Betrag
                    Else
                        .Einnahmen += Item.Betrag
                    End If
                    If Item.Typ = Funktionen.Allgemeines.Fixkosten Then .Fixkosten += Item.Betrag
                    If Item.Typ = Funktionen.Allgemeines.Fixbezüge Then .Fixbezüge += Item.Betrag
                End With
            Next
            Return Totals
        End Function

        Private Sub SetProgress(ReportProgress As Boolean, Infos As ProgrammInfos, Value As Integer)
            If ReportProgress Then Infos.ReadProgress = Value
        End Sub

    End Class
End Namespace
