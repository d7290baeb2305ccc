Imports System.Windows
Imports System.Windows.Documents
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.ViewModel.Window
    ''' <summary>
    ''' View model of the print preview (View.Window.ReportViewer): the document to show and its
    ''' page margin.
    ''' </summary>
    Public Class ReportViewer
        Inherits Base.ViewModelBase

        ''' <summary>
        ''' The margin starts at zero and is kept even while no document is set, so a document
        ''' assigned later still receives it.
        ''' </summary>
        Private _Rand As New Thickness(0)
        Private _Document As FlowDocument

        Public Sub New(Container As IUnityContainer, Name As String)
            MyBase.New(Container, Name)
        End Sub

        Public Property Rand As Thickness
            Get
                Return _Rand
            End Get
            Set(value As Thickness)
                _Rand = value
                ' Copying the margin into the document's PagePadding keeps the two in step; with
                ' no document, only the field changes.
                If Not IsNothing(_Document) Then _Document.PagePadding = value
                OnPropertyChanged("Rand")
            End Set
        End Property

        Public Property Document As FlowDocument
            Get
                Return _Document
            End Get
            Set(value As FlowDocument)
                _Document = value
                ' A new document takes the current margin at once, so a margin set before the
                ' document is not lost.
                If Not IsNothing(_Document) Then _Document.PagePadding = _Rand
                OnPropertyChanged("Document")
            End Set
        End Property
    End Class
End Namespace
