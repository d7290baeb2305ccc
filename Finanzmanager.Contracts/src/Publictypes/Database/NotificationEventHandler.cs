namespace Finanzmanager.Contracts.Publictypes.Database
{
    /// <summary>
    /// Signalisiert einen Benachrichtigungs-Event des DatabaseUpdaters
    /// </summary>
    /// <param name="Text">Benachrichtigungstext</param>
    public delegate void NotificationEventHandler(string Text);
}
