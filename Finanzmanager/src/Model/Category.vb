' A node in the category tree, holding an ID, a name, a parent link and a list of children, plus
' revenue and expenditure totals for display. A category counts as a child only when ParentID is
' positive and the Parent object is also set; FullName and isChild both apply this same test. No
' change notifications are raised, so bindings read the values once.
Imports Finanzmanager.Classes

Namespace Finanzmanager.Model
Public Class Category

    Private _ID As Integer = 0
    Private _Name As String = String.Empty
    Private _Parent As Category
    Private _ParentID As Integer = 0
    ''' <summary>
    ''' Starts as an empty list, so the copy constructor and callers can add children straight away.
    ''' </summary>
    Private _Children As List(Of Category) = New List(Of Category)
    Private _Expenditure As Decimal = 0D
    Private _Revenue As Decimal = 0D

    Sub New()

    End Sub

    ''' <summary>
    ''' Shares the Parent object by reference but copies Children recursively, each child going
    ''' through this same constructor.
    ''' </summary>
    Sub New(defaultContent As Category)
        With defaultContent
            Me.ID = .ID
            Me.Name = .Name
            Me.ParentID = .ParentID
            Me.Parent = .Parent
            Me.Expenditure = .Expenditure
            Me.Revenue = .Revenue

            .Children.ForEach(AddressOf AddChildCopy)
        End With
    End Sub

    Property ID As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Property Parent As Category
        Get
            Return _Parent
        End Get
        Set(Value As Category)
            _Parent = Value
        End Set
    End Property

    Property ParentID As Integer
        Get
            Return _ParentID
        End Get
        Set(Value As Integer)
            _ParentID = Value
        End Set
    End Property

    Property Children As List(Of Category)
        Get
            Return _Children
        End Get
        Set(Value As List(Of Category))
            _Children = Value
        End Set
    End Property

    ''' <summary>
    ''' Example: Name "Strom" with ParentID 2 and a Parent named "Wohnen" gives "Strom (Wohnen)";
    ''' with ParentID 2 but no Parent object set, it gives just "Strom".
    ''' </summary>
    ReadOnly Property FullName As String
        Get
            If Me.ParentID <= 0 OrElse IsNothing(Me.Parent) Then
                Return Me.Name
            Else
                Return Me.Name & " (" & Me.Parent.Name & ")"
            End If
        End Get
    End Property

    ReadOnly Property isChild As Boolean
        Get
            If Me.ParentID <= 0 OrElse IsNothing(Me.Parent) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Property Expenditure As Decimal
        Get
            Return _Expenditure
        End Get
        Set(ByVal value As Decimal)
            _Expenditure = value
        End Set
    End Property
    Property Revenue As Decimal
        Get
            Return _Revenue
        End Get
        Set(ByVal value As Decimal)
            _Revenue = value
        End Set
    End Property

    Public ReadOnly Property RevenueLabelText As String
        Get
            ' Joins the name, a comma and the total as formatted by the shared currency helper;
            ' ExpenditureLabelText below does the same for expenditure.
            Return Name & ", " & Functions.Common.FormatCurrency(Revenue)
        End Get
    End Property

    Public ReadOnly Property ExpenditureLabelText As String
        Get
            Return Name & ", " & Functions.Common.FormatCurrency(Expenditure)
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Joins ID, "#" and Name; for example, ID 4 with Name "Strom" gives "4#Strom".
        Return ID & "#" & Name
    End Function

    Private Sub AddChildCopy(lCategory As Category)
        Children.Add(New Category(lCategory))
    End Sub
End Class
End Namespace
