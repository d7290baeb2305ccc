Imports Microsoft.Practices.Unity
Imports System.Windows
Imports Finanzmanager.Special

Namespace Finanzmanager.Funktionen
    ''' <summary>
    ''' Shows the selected month's records for the active user in a report viewer window. Each
    ''' dependency is resolved from the container on every access, so it reflects what is registered
    ''' at call time.
    ''' </summary>
    Public Class Print
		Public Sub New(ByVal Container As Microsoft.Practices.Unity.IUnityContainer)
			IUContainer = Container
		End Sub

		Private Property IUContainer As Microsoft.Practices.Unity.IUnityContainer
		Private ReadOnly Property lng As Global.Contracts.Repository.ILngRepository
			Get
				Return IUContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)()
			End Get
		End Property
        Private ReadOnly Property Datenbank As PrivateTypes.Class.DatenbankInfo
            Get
                Return IUContainer.Resolve(Of Data.Repositories.Repository)().Datenbank
            End Get
        End Property
        Private ReadOnly Property ProgrammInfos As PrivateTypes.Class.ProgrammInfos
            Get
                Return IUContainer.Resolve(Of Data.Repositories.Repository)().ProgrammInfos
            End Get
        End Property

        Public Sub PrintCurrentMonth()
            Try
                ' Loads every record of the selected year, then filters by month and active user
                ' in memory.
                Dim vMonatDaten As List(Of PrivateTypes.Class.Record) = IUContainer.Resolve(Of Datenbank.Content.MonatLesen).GetYearContent(Datenbank.Connection, ProgrammInfos.AusgewähltesJahr)
                If Not IsNothing(vMonatDaten) AndAlso Not vMonatDaten.Count = 0 Then
                    Dim SearchedContent As List(Of PrivateTypes.Class.Record) = vMonatDaten.FindAll(Function(item As PrivateTypes.Class.Record) item.Monat = ProgrammInfos.AusgwählterMonat AndAlso item.UserID = ProgrammInfos.AktiverUser.ID)
                    ' Nothing is shown when the year or the filtered month has no records.
                    If IsNothing(SearchedContent) OrElse SearchedContent.Count = 0 Then Return

                    ' This FlowDocument, despite its name, holds the single overview block built
                    ' from the filtered records by the resolved FlowDocument's
                    ' GetEinAusgabenÜbersicht.
                    Dim oParagraph1 As New System.Windows.Documents.FlowDocument
                    Dim newReportFlowDocument As FlowDocument = IUContainer.Resolve(Of FlowDocument)()
                    oParagraph1.Blocks.Add(newReportFlowDocument.GetEinAusgabenÜbersicht(SearchedContent, Nothing))

					' The window's Name is the localized print caption, falling back to "Drucken".
					Dim ReportViewerWindow As ViewModel.Window.ReportViewer = IUContainer.Resolve(Of ViewModel.Window.ReportViewer)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("Global", "CmdPrint", "Drucken")))
                    With ReportViewerWindow
                        .Rand = New Thickness(25, 25, 25, 25)
                        .Document = oParagraph1
                    End With
                    Call IUContainer.Resolve(Of WindowController).ShowWindow(ReportViewerWindow, Nothing)
                End If
            Catch ex As Exception
                ' The user sees the message first, then the exception goes to the global handler
                ' with its origin tagged.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Call Application.GlobalExceptionHandler(CreateNewException("Class [MainWindow] Sub [PrintCurrentMonth]", ex))
            End Try
        End Sub

    End Class
End Namespace
