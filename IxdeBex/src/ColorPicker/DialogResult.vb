' Declares two result codes within the ColorPicker namespace, with OK fixed at 1 and Cancel at 2.
Namespace ColorPicker
Public Enum DialogResult
    OK = 1
    Cancel = 2
End Enum
End Namespace
