Namespace Finanzmanager.PrivateTypes.[Enum]
''' <summary>
''' Zurückgabewerte, die z.B. von den MessageBoxen benötigt werden
''' </summary>
Public Enum WindowResults As Byte
    Ok = 0
    Yes = 1
    Cancel = 2
    Abort = 3
    Close = 4
    Undefined = 5
    DeleteOnly = 6
    DeleteAdd = 7
    Open = 8
    [New] = 9
    Save = 10
    Apply = 11
    [Error] = 12
End Enum
End Namespace
