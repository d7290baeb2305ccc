Namespace Finanzmanager.Special.Comparer
    ''' <summary>
    ''' Strings are equal when they differ only in case or surrounding blanks: the program's
    ''' IEStringIgnoreCase under the name the older generation uses.
    ''' </summary>
    Public Class StringListIgnoreCase
        Inherits Global.Finanzmanager.Classes.Functions.Comparer.IEStringIgnoreCase
    End Class

    ''' <summary>
    ''' Sorts strings in ascending order, ignoring case and surrounding blanks: the program's
    ''' ICStringIgnoreCase under the name the older generation uses.
    ''' </summary>
    Public Class SortListOfString
        Inherits Global.Finanzmanager.Classes.Functions.Comparer.ICStringIgnoreCase

        Public Sub New()
            SortDirection = System.ComponentModel.ListSortDirection.Ascending
        End Sub
    End Class
End Namespace
