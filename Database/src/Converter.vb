Imports System.Data.OleDb
Imports Contracts.Database

''' <summary>
''' Maps between .NET types, OleDbType members and type-name strings; InsertLine uses the first
''' mapping to type its parameters, and CreateTable uses the string mapping to type its
''' default-content columns.
''' </summary>
Public Class Converter

    ''' <summary>
    ''' Select Case tests the cases from top to bottom and returns on the first match, so each .NET
    ''' type gets the first OleDbType listed for it: String gives BSTR, Decimal gives Currency, Date
    ''' gives OleDbType.Date, Object gives IDispatch and Byte() gives Binary. A type that is not
    ''' listed, for example Char or DateTimeOffset, reaches Case Else.
    ''' </summary>
    Public Shared Function FromSystemTypeToOleDbType(ByVal Type As System.Type) As Data.OleDb.OleDbType
        Select Case Type
            ' GetType(Nullable) is the non-generic System.Nullable class, so a Nullable(Of
            ' Integer) does not match here; pairing it with Empty mirrors the reverse mapping
            ' below.
            Case GetType(Nullable) : Return OleDbType.Empty
            Case GetType(Short) : Return OleDbType.SmallInt
            Case GetType(Integer) : Return OleDbType.Integer
            Case GetType(Single) : Return OleDbType.Single
            Case GetType(Double) : Return OleDbType.Double
            Case GetType(Decimal) : Return OleDbType.Currency
            Case GetType(Date) : Return OleDbType.Date
            Case GetType(String) : Return OleDbType.BSTR
            Case GetType(Object) : Return OleDbType.IDispatch
            Case GetType(System.Exception) : Return OleDbType.Error
            Case GetType(Boolean) : Return OleDbType.Boolean
            Case GetType(Object) : Return OleDbType.Variant
            Case GetType(Object) : Return OleDbType.IUnknown
            Case GetType(Decimal) : Return OleDbType.Decimal
            Case GetType(SByte) : Return OleDbType.TinyInt
            Case GetType(Byte) : Return OleDbType.UnsignedTinyInt
            Case GetType(UShort) : Return OleDbType.UnsignedSmallInt
            Case GetType(UInteger) : Return OleDbType.UnsignedInt
            Case GetType(Long) : Return OleDbType.BigInt
            Case GetType(ULong) : Return OleDbType.UnsignedBigInt
            Case GetType(Date) : Return OleDbType.Filetime
            Case GetType(Guid) : Return OleDbType.Guid
            Case GetType(Byte()) : Return OleDbType.Binary
            Case GetType(String) : Return OleDbType.Char
            Case GetType(String) : Return OleDbType.WChar
            Case GetType(Decimal) : Return OleDbType.Numeric
            Case GetType(Date) : Return OleDbType.DBDate
            Case GetType(TimeSpan) : Return OleDbType.DBTime
            Case GetType(Date) : Return OleDbType.DBTimeStamp
            Case GetType(Object) : Return OleDbType.PropVariant
            Case GetType(Decimal) : Return OleDbType.VarNumeric
            Case GetType(String) : Return OleDbType.VarChar
            Case GetType(String) : Return OleDbType.LongVarChar
            Case GetType(String) : Return OleDbType.VarWChar
            Case GetType(String) : Return OleDbType.LongVarWChar
            Case GetType(Byte()) : Return OleDbType.VarBinary
            Case GetType(Byte()) : Return OleDbType.LongVarBinary
            ' An unsupported type raises a plain Exception; callers such as InsertLine catch it
            ' and rethrow it with their own function name appended.
            Case Else : Throw New Exception("DataType Not Supported")
        End Select
    End Function

    ''' <summary>
    ''' Each listed OleDbType yields one .NET type, but several collapse onto the same type, so a
    ''' round trip does not always return the starting value: VarWChar gives String, and String
    ''' mapped back gives BSTR; DBTimeStamp gives Date, which maps back to OleDbType.Date.
    ''' </summary>
    Public Shared Function FromOleDBTypeToSystemType(ByVal Type As System.Data.OleDb.OleDbType) As System.Type
        Select Case Type
            Case Data.OleDb.OleDbType.Empty : Return GetType(Nullable)
            Case Data.OleDb.OleDbType.SmallInt : Return GetType(Short)
            Case Data.OleDb.OleDbType.Integer : Return GetType(Integer)
            Case Data.OleDb.OleDbType.Single : Return GetType(Single)
            Case Data.OleDb.OleDbType.Double : Return GetType(Double)
            Case Data.OleDb.OleDbType.Currency : Return GetType(Decimal)
            Case Data.OleDb.OleDbType.Date : Return GetType(Date)
            Case Data.OleDb.OleDbType.BSTR : Return GetType(String)
            Case Data.OleDb.OleDbType.IDispatch : Return GetType(Object)
            Case Data.OleDb.OleDbType.Error : Return GetType(System.Exception)
            Case Data.OleDb.OleDbType.Boolean : Return GetType(Boolean)
            Case Data.OleDb.OleDbType.Variant : Return GetType(Object)
            Case Data.OleDb.OleDbType.IUnknown : Return GetType(Object)
            Case Data.OleDb.OleDbType.Decimal : Return GetType(Decimal)
            Case Data.OleDb.OleDbType.TinyInt : Return GetType(sbyte)
            Case Data.OleDb.OleDbType.UnsignedTinyInt : Return GetType(byte)
            Case Data.OleDb.OleDbType.UnsignedSmallInt : Return GetType(UShort)
            Case Data.OleDb.OleDbType.UnsignedInt : Return GetType(UInteger)
            Case Data.OleDb.OleDbType.BigInt : Return GetType(Long)
            Case Data.OleDb.OleDbType.UnsignedBigInt : Return GetType(ULong)
            Case Data.OleDb.OleDbType.Filetime : Return GetType(Date)
            Case Data.OleDb.OleDbType.Guid : Return GetType(Guid)
            Case Data.OleDb.OleDbType.Binary : Return GetType(Byte())
            Case Data.OleDb.OleDbType.Char : Return GetType(String)
            Case Data.OleDb.OleDbType.WChar : Return GetType(String)
            Case Data.OleDb.OleDbType.Numeric : Return GetType(Decimal)
            Case Data.OleDb.OleDbType.DBDate : Return GetType(Date)
            Case Data.OleDb.OleDbType.DBTime : Return GetType(TimeSpan)
            Case Data.OleDb.OleDbType.DBTimeStamp : Return GetType(Date)
            Case Data.OleDb.OleDbType.PropVariant : Return GetType(Object)
            Case Data.OleDb.OleDbType.VarNumeric : Return GetType(Decimal)
            Case Data.OleDb.OleDbType.VarChar : Return GetType(String)
            Case Data.OleDb.OleDbType.LongVarChar : Return GetType(String)
            Case Data.OleDb.OleDbType.VarWChar : Return GetType(String)
            Case Data.OleDb.OleDbType.LongVarWChar : Return GetType(String)
            Case Data.OleDb.OleDbType.VarBinary : Return GetType(Byte())
            Case Data.OleDb.OleDbType.LongVarBinary : Return GetType(Byte())
            ' Reached by any value that is not among the listed members, for example an integer
            ' cast to OleDbType.
            Case Else : Throw New Exception("DataType Not Supported")
        End Select
    End Function

    ''' <summary>
    ''' Compares the lower-cased name against a few fixed spellings, so "MEMO" and "Text" both give
    ''' String. Every other name, including "integer" or "datetime", gives Object, which
    ''' FromSystemTypeToOleDbType turns into IDispatch when InsertLine builds its parameters. A
    ''' Nothing argument fails on ToLower.
    ''' </summary>
    Public Shared Function FromStringToSystemType(ByVal Type As String) As System.Type
        Select Case Type.ToLower
            Case "string", "memo", "text", "varchar" : Return GetType(String)
            Case "currency" : Return GetType(Decimal)
            Case "logical" : Return GetType(Boolean)
            Case "oleobject" : Return GetType(System.Object)
            ' Unknown names fall back to Object instead of throwing, unlike the other two
            ' mappings.
            Case Else : Return GetType(System.Object)
        End Select
    End Function

End Class
