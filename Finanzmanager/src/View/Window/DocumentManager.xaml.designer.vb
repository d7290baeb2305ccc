Namespace Finanzmanager.View.Window
Partial Public Class DocumentManager
    Inherits Global.System.Windows.Window
    
    '''<summary>
    '''TreeviewAcc-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents TreeviewAcc As Global.System.Windows.Controls.TreeView
    
    '''<summary>
    '''StackPanelAuswahl-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents StackPanelAuswahl As Global.System.Windows.Controls.Grid
End Class
End Namespace
