Namespace Finanzmanager.Funktionen
    ''' <summary>
    ''' The password encryption of the older generation (Contracts's IAES): the program's AES converter
    ''' (Finanzmanager.AES) under this interface.
    ''' </summary>
    Public Class AESConverter
        Inherits Global.Finanzmanager.AES.Converter
        Implements Global.Contracts.AES.IAES

        Private Function ToAES(Text As String, MasterPassword As String) As String Implements Global.Contracts.AES.IAES.ConvertStringToAES
            Return ConvertStringToAES(Text, MasterPassword)
        End Function

        Private Function FromAES(AESString As String, MasterPassword As String) As String Implements Global.Contracts.AES.IAES.ConvertAESToString
            Return ConvertAESToString(AESString, MasterPassword)
        End Function
    End Class
End Namespace
