Imports System.Globalization
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.Funktionen
Public Class Allgemeines

#Region "Globale Variablen"
    ''' <summary>
    ''' Erlaubte Zeichen in Datenbankpasswörtern (Ausgeschriebene Sonderzeichen, kann als String übergeben werden)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const DatenbankPwZeichen As String = "[';§\$\^°µ~\|#€]"
    ''' <summary>
    ''' Erlaubte Zeichen in Benutzerpasswörtern (Ausgeschriebene Sonderzeichen, kann als String übergeben werden)
    ''' </summary>
    ''' <remarks></remarks>
    Public Const BenutzerPwZeichen As String = "['§°\^´`]"
    Public Const Fixkosten As String = "Fixkosten"
    Public Const Fixbezüge As String = "Fixbezüge"
    ''' <summary>
    ''' Einnahmen
    ''' </summary>
    ''' <remarks></remarks>
    Public Const Einnahme As String = "Einnahmen"
    ''' <summary>
    ''' Ausgaben
    ''' </summary>
    ''' <remarks></remarks>
    Public Const Ausgabe As String = "Ausgabe"
    Public Const tbl_Vorlagen As String = "Vorlagen"
    Public Const tbl_Kategorien As String = "Kategorien"
    Public Const tbl_laufendeEinnahmen As String = "laufende_Einnahmen"
    Public Const tbl_laufendeAusgaben As String = "laufende_Kosten"
    Public Const tbl_DBUser As String = "DBUser"
    Public Const tbl_Account As String = "AccountTable"
    Public Const tbl_Dateien As String = "Dateien"

    Public Shared CurrentDatabaseVersion As New Version(4, 0, 0, 0)

    Private Shared ReadOnly Property XMLDok As String
        Get
            Return My.Settings.XMLPath
        End Get
    End Property

#End Region

#Region "Sprache"
    ''' <summary>
    ''' Gibt das Währungszeichen der ensprechenden Sprache zurück
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property Währungszeichen() As String
        Get
            ' Formats 1 with no decimals in the current culture and removes the digit, then pads
            ' with one blank on each side. Example: en-US "$1" gives " $ ".
            Dim myWährungszeichen As String = FormatCurrency("1", 0)
            myWährungszeichen = myWährungszeichen.Replace("1", "")
            myWährungszeichen = " " & myWährungszeichen & " "
            Return myWährungszeichen
        End Get
    End Property

    Public Shared Function MonatsnummerToName(Nummer As Byte) As String
        ' Nummer must be 1 to 12, otherwise the DateTime constructor throws. The year and day are
        ' fixed, and only the month name in the current culture is used.
        Dim Datum As New DateTime(2010, Nummer, 1)
        Dim Name As String = Format(Datum, "MMMM")
        Return Name
    End Function

 
#End Region

#Region "vb2010"
    ''' <summary>
    ''' Wandelt Sprachen vom Languagepack in valide für Thread-Sprache (Five Letter) um
    ''' </summary>
    ''' <param name="Language"></param>
    ''' <returns>Fünf Buchstaben Sprache (Zwei Buchstaben Sprache - Zwei Buchstaben Land - Bindestrich in Mitte)</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertLanguage(Language As String) As String
        ' A five-character value containing a hyphen, such as "en-GB", is taken as a culture name
        ' as it is. InStr returns a position, and any non-zero position counts as True.
        If Len(Language) = 5 And InStr(Language, "-") Then
            Return Language
        End If

        Select Case Language.ToLower
            Case "deutsch"
                Return "de-DE"
            Case "english"
                Return "en-US"
            Case Else
                ' Callers must treat the empty string as "unknown language". GetLanguage throws on
                ' it.
                Return "" 'Unbekannte Sprache -> Fehler
        End Select

    End Function

    ''' <summary>
    ''' Gibt den Sprachnamen (Deutsch oder English) zur übergebenen oder aktuellen Kultur zurück
    ''' </summary>
    ''' <param name="lngShort"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSystemLanguageLongFormat(Optional lngShort As String = "") As String
        Dim language As String = If(String.IsNullOrWhiteSpace(lngShort), System.Globalization.CultureInfo.CurrentCulture.Name, lngShort)

        Select Case True
            Case language.StartsWith("de")
                Return "Deutsch"
            Case Else
                Return "English"
        End Select


    End Function

    ''' <summary>
    ''' Gibt die LGF datei im gui dir zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLanguageFile() As String
        Return IO.Path.Combine(My.Application.Info.DirectoryPath, "Resources\language.xml")
    End Function

    ''' <summary>
    ''' Gibt die eingestellte Sprache zurück. Ist diese nicht vorhanden die Sprache des Systems
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLanguage(ByVal IUContainter As IUnityContainer) As String
        Try


            Dim myXml = IUContainter.Resolve(Of Global.Contracts.Xml.IXml)(New ParameterOverrides From {{"Path", My.Settings("XMLPath").ToString()}})

            Dim Repository = IUContainter.Resolve(Of Data.Repositories.Repository)

            Dim tmpSprache As String

            ' The reply "ERROR" is handled separately from an empty value. In that case the
            ' installed UI culture name is returned unconverted and nothing is written back to the
            ' settings file.
            tmpSprache = myXml.XML_Wert_lesen(XMLDok, "Finanzmanager/Einstellungen/Sprache", "Value")
            If tmpSprache = "ERROR" Then
                tmpSprache = System.Globalization.CultureInfo.InstalledUICulture.Name
                Repository.Settings.Sprache = Allgemeines.GetSystemLanguageLongFormat()
            Else
                ' An empty setting is filled with "Deutsch" or "English", derived from the
                ' installed UI culture, and saved so later starts read it directly.
                If String.IsNullOrWhiteSpace(tmpSprache) Then
                    tmpSprache = Allgemeines.GetSystemLanguageLongFormat(System.Globalization.CultureInfo.InstalledUICulture.Name)
                    IUContainter.Resolve(Of Global.Contracts.Xml.IXml)().XML_Wert_Speichern(My.Settings.XMLPath, "Finanzmanager/Einstellungen/Sprache", "Value", tmpSprache)
                End If

                Repository.Settings.Sprache = tmpSprache
                tmpSprache = Allgemeines.ConvertLanguage(tmpSprache)

                If tmpSprache = "" Then
                    Throw New Exception("Sprache nicht konvertierbar!")
                End If
            End If

            Return tmpSprache
        Catch ex As Exception
            Application.GlobalExceptionHandler(ex)
            ' Every failure still yields a culture name, so callers always get a value they can
            ' use.
            Return System.Globalization.CultureInfo.InstalledUICulture.Name
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Startet das Programm neu
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub RestartApplication()
        ' The new process is started before Shutdown, so both instances run briefly at the same
        ' time.
        System.Diagnostics.Process.Start(System.Windows.Application.ResourceAssembly.Location)
        System.Windows.Application.Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Erstellt eine Kopie der übergeben Datenbank und gibt den Dateipfad zurück
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateTmpDB(Datenbankpfad As String) As String
        ' GetTempPath ends with a separator, so plain concatenation gives a valid path. Nothing
        ' here deletes the copy.
        Dim myTempDatenbankpfad As String = System.IO.Path.GetTempPath & System.IO.Path.GetRandomFileName
        System.IO.File.Copy(Datenbankpfad, myTempDatenbankpfad, True)

        Return myTempDatenbankpfad

    End Function

    ''' <summary>
    ''' Versucht die übergebene temporäre DB zurück zu kopieren
    ''' </summary>
    ''' <param name="tmpDB"></param>
    ''' <param name="Datenbankpfad"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RestoreTmpDB(tmpDB As String, Datenbankpfad As String) As Boolean
        Try
            ' Overwrites the database file with the copy. Failures are reported and returned as
            ' False.
            System.IO.File.Copy(tmpDB, Datenbankpfad, True)
            Return True
        Catch ex As Exception
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gibt die Größe der Datei in KB bzw. MB zurück. Größe mit/ohne Bezeichung
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Get_Dateiinfo_MB(Optional ByVal Dateipfad As String = "", Optional ByVal Größe As Double = Nothing, Optional ByVal Größenbezeichungweglassen As Boolean = False) As String
        Dim tmpGröße As Double
        If Dateipfad <> "" Then
            tmpGröße = FileLen(Dateipfad)       'Größe in Byte
        Else
            ' When no path is given and Größe is omitted, the size is 0 and the result is "0.000
            ' KB".
            tmpGröße = Größe
        End If
        ' The switch point is 1,000,000 bytes, but the divisor is 1024. Example: 500,000 bytes
        ' gives "488.281 KB", and 1,000,000 bytes gives "0.954 MB". The decimal separator follows
        ' the current culture.
        Select Case tmpGröße
            Case Is < 1000000
                tmpGröße = tmpGröße / 1024
                If Größenbezeichungweglassen Then
                    Return Format(tmpGröße, "0.0000")
                Else
                    Return Format(tmpGröße, "0.000 KB")
                End If
            Case Else
                tmpGröße = tmpGröße / 1024 / 1024
                If Größenbezeichungweglassen Then
                    Return Format(tmpGröße, "0.0000")
                Else
                    Return Format(tmpGröße, "0.000 MB")
                End If
        End Select
    End Function

    ''' <summary>
    ''' Prüft ob das Zeichen ' im Text vorhanden ist und gibt entsprechen True oder False bezogen auf die DB zurück
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TextIsNotAllowed(ByVal Text As String) As Boolean
        ' A null text makes IsMatch throw instead of returning a result.
        Dim myRegex As New System.Text.RegularExpressions.Regex("[']")

        Return myRegex.IsMatch(Text)

    End Function

    ''' <summary>
    ''' Prüft ob der Text ein nicht erlaubtes zeichen enthält
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TextIsNotOnlyNumber(ByVal Text As String) As Boolean
        Dim myRegex As New System.Text.RegularExpressions.Regex("\A[0-9 . ,]*\z")

        Return Not myRegex.IsMatch(Text)

    End Function

    ''' <summary>
    ''' Prüft ob Text ein nicht erlaubtes Zeichen enthält, Rückgabe entsprechende Boolean
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TextIsNotAllowedForPWOrUser(ByVal Text As String) As Boolean
        ' The blanks between the characters are part of the character class, so a space also
        ' counts as not allowed.
        Dim myRegex As New System.Text.RegularExpressions.Regex("[' § ° ^ ´ `]")

        Return myRegex.IsMatch(Text)
    End Function

    ''' <summary>
    ''' Prüft ob der Text einen Teilstring enthält
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="Contains"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TextContains(ByVal Text As String, ByVal Contains As String) As Boolean
        ' Contains is used as a regular expression and matched ignoring case, so characters like
        ' "." or "(" act as pattern syntax.
        Dim myMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Text, Contains, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Return myMatch.Success
    End Function

#Region "Rechts und Links abschneiden"
    ''' <summary>
    ''' Text von rechts um Zahl Buchstaben schneiden. Rückgabe: gekürzter Text.
    ''' </summary>
    ''' <param name="sText">Text</param>
    ''' <param name="nLen">Anzahl Buchstaben</param>
    ''' <returns>gekürzter Text</returns>
    ''' <remarks></remarks>
    Public Shared Function RightString(ByVal sText As String, ByVal nLen As Integer) As String
        Try
            ' Lengths beyond the text are clipped. A negative length or a null text ends in the
            ' catch block and gives "". Example: RightString("Konto", 3) returns "nto".
            If nLen > sText.Length Then nLen = sText.Length
            Return sText.Substring(sText.Length - nLen)
        Catch ex As Exception
            ' Fehler
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Text von links um Zahl Buchstaben schneiden. Rückgabe: gekürzter Text.
    ''' </summary>
    ''' <param name="sText">Text</param>
    ''' <param name="nLen">Anzahl Buchstaben</param>
    ''' <returns>gekürzter Text</returns>
    ''' <remarks></remarks>
    Public Shared Function LeftString(ByVal sText As String, ByVal nLen As Integer) As String
        Try
            ' Same clipping as RightString. Example: LeftString("Konto", 10) returns "Konto".
            If nLen > sText.Length Then nLen = sText.Length
            Return sText.Substring(0, nLen)
        Catch ex As Exception
            ' Fehler
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Textausgabe des übergebenen Betrages
    ''' </summary>
    ''' <param name="Betrag">Der Wert des Betrages als String!</param>
    ''' <returns>Den formatierten Betrag als string mit HTML Zeichen um Euro darstellen zu können.</returns>
    ''' <remarks></remarks> 
    Public Shared Function FormatBetrag(ByVal Betrag As String) As String
        ' Betrag is converted using the current culture, and non-numeric text throws. Only the
        ' euro sign is replaced by its HTML entity.
        Dim Value As String = FormatCurrency(Betrag)
        Value = Value.Replace("€", "&euro;")
        Return Value
    End Function

    ''' <summary>
    ''' Textausgabe des übergebenen Datums
    ''' </summary>
    ''' <param name="Datum">Der Wert des Datum als String!</param>
    ''' <returns>Das formatierte Datum als string</returns>
    ''' <remarks></remarks>
    Public Shared Function FormatDatum(ByVal Datum As String) As String
        ' Parsing and output both follow the current culture, and unparseable text throws.
        Return CDate(Datum).ToShortDateString()
    End Function

    ''' <summary>
    ''' Textausgabe umschreiben
    ''' </summary>
    ''' <param name="Text">Text der angepasst werden soll</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SonderzeichenToHTML(ByVal Text As String) As String
        ' Only these lowercase umlauts, ß, € and ´ are replaced. Everything else passes through
        ' unchanged.
        Dim NewText = System.Text.RegularExpressions.Regex.Replace(Text, "ä", "&auml;")
        NewText = System.Text.RegularExpressions.Regex.Replace(NewText, "ö", "&ouml;")
        NewText = System.Text.RegularExpressions.Regex.Replace(NewText, "ü", "&uuml;")
        NewText = System.Text.RegularExpressions.Regex.Replace(NewText, "ß", "&szlig;")
        NewText = System.Text.RegularExpressions.Regex.Replace(NewText, "€", "&euro;")
        NewText = System.Text.RegularExpressions.Regex.Replace(NewText, "´", "&#180;")

        Return NewText
    End Function

    ''' <summary>
    ''' Ersetzt einen String in einem Text
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="ValueToReplace"></param>
    ''' <param name="ReplaceValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReplaceString(Text As String, ValueToReplace As String, ReplaceValue As String) As String
        ' ValueToReplace is a regular expression matched ignoring case, and ReplaceValue can use
        ' "$" substitutions. "#Placeholder#" contains no pattern characters.
        Return System.Text.RegularExpressions.Regex.Replace(Text, "(" & ValueToReplace & ")", ReplaceValue, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Erstellt die neue Exception
    ''' </summary>
    ''' <param name="CoustomMessage"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateNewException(ByVal CoustomMessage As String, ByVal e As Exception) As Exception
        ' The new exception keeps e's message text. When e has an inner exception, that inner
        ' exception becomes the new inner one instead of e.
        If IsNothing(e.InnerException) Then
            Return New Exception(CoustomMessage & vbNewLine & e.Message, e)
        Else
            Return New Exception(CoustomMessage & vbNewLine & e.Message, e.InnerException)
        End If

    End Function

End Class
End Namespace
