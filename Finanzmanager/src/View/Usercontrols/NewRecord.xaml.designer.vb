Namespace Finanzmanager.View.Usercontrols
Partial Public Class NewRecord
    Inherits Global.System.Windows.Controls.UserControl
    
    '''<summary>
    '''TxtVer-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents TxtVer As Global.Finanzmanager.Special.ExtTextBox
    
    '''<summary>
    '''TxtBetrag-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents TxtBetrag As Global.Finanzmanager.Special.ExtTextBox
    
    '''<summary>
    '''txtNotiz-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents txtNotiz As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''CmdSave-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents CmdSave As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''CmdCancel-Steuerelement.
    '''</summary>
    '''<remarks>
    '''Automatisch generiertes Feld.
    '''Zum Ändern kann das Feld in die Codedatei hinter der Deklaration verschoben werden.
    '''</remarks>
    Friend WithEvents CmdCancel As Global.System.Windows.Controls.Button
End Class
End Namespace
