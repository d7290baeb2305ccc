Imports System.Globalization, Contracts.Repository
Imports System.Windows.Controls
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.Special
    Public Class ValidateBetrag
        Inherits ValidationRule

        Public Overrides Function Validate(ByVal value As Object, ByVal cultureInfo As CultureInfo) As ValidationResult
            Try
                ' Valid only when the value converts to Decimal and its two-decimal text converts
                ' back. The converted number itself is not used.
                Dim output As Decimal = CDec(String.Format("{0:f2}", CDec(value)))
                Return New ValidationResult(True, "")
            Catch ex As Exception
                ' Any conversion error marks the input as invalid and shows the localized message.
                Return New ValidationResult(False, Application.IUContainer.Resolve(Of ILngRepository).GetValue("Validation", "ValidateBetragError", "Kein gültiger Betrag!"))
            End Try
        End Function

    End Class
End Namespace
