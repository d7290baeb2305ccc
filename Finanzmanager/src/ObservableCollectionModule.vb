Namespace Finanzmanager
Module ObservableCollectionModule

    ''' <summary>
    ''' Action runs once per item, in the order the enumerable yields them.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Sub ForEach(Of T)(ByVal enumerable As IEnumerable(Of T), ByVal action As Action(Of T))
        For Each item In enumerable
            ' An exception thrown by action ends the loop, skipping the remaining items.
            action(item)
        Next
    End Sub

End Module
End Namespace
