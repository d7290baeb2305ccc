Namespace Finanzmanager.View.Window
Partial Public Class BezeichnerEingabe
    Inherits Global.System.Windows.Window
    
    '''<summary>
    '''CmdÜbernehmen-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents CmdÜbernehmen As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''CmdCancel-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents CmdCancel As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''TxtMeldung-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents TxtMeldung As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''GridContainer-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents GridContainer As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''TxtEingabeBox-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents TxtEingabeBox As Global.System.Windows.Controls.TextBox
End Class
End Namespace
