' Stand-in for SQL Server, not the real product: the in-memory catalog (databases, tables, columns,
' indexes, rows) and the column types that the stand-in server keeps while its process lives.

Imports System.Globalization
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>
''' An error as SQL Server reports it: number, class (severity) and message. The TDS layer turns it
''' into an ERROR token, which the client raises as SqlException.
''' </summary>
Public Class SqlError
    Inherits Exception

    Public ReadOnly Property Number As Integer
    Public ReadOnly Property Severity As Byte

    Public Sub New(number As Integer, severity As Byte, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub

    ''' <summary>What the stand-in does not implement fails loudly, never as a silent success.</summary>
    Public Shared Function Unsupported(what As String) As SqlError
        Return New SqlError(50000, 16, "Il sostituto di SQL Server non supporta: " & what & ".")
    End Function

End Class

''' <summary>
''' One database (catalog). Table names compare ignoring case, as under Latin1_General_CI_AS; only
''' the dbo schema exists.
''' </summary>
Public Class Database

    Public ReadOnly Property Name As String
    Public ReadOnly Property Tables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
    Private lastObjectId As Integer = 1000

    Public Sub New(name As String)
        Me.Name = name
    End Sub

    Friend Function NewObjectId() As Integer
        lastObjectId += 1
        Return lastObjectId
    End Function

End Class

Public Class Table

    Public Property Name As String
    Public Property ObjectId As Integer
    Public ReadOnly Property Columns As New List(Of Column)
    Public ReadOnly Property Rows As New List(Of Object())
    Public ReadOnly Property Indexes As New List(Of Index)

    ''' <summary>The last identity value handed out; Nothing until the first insert.</summary>
    Friend Property CurrentIdentity As Long?

    ''' <summary>Position of the column, ignoring case, or -1.</summary>
    Public Function ColumnIndex(columnName As String) As Integer
        Return Columns.FindIndex(Function(c) String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase))
    End Function

End Class

Public Class Column

    Public Property Name As String
    Public Property Type As SqlType
    Public Property Nullable As Boolean = True
    Public Property IdentitySeed As Long?
    Public Property IdentityIncrement As Long = 1
    Public Property DefaultValue As ScalarExpression

End Class

Public Class Index

    Public Property Name As String
    Public Property KeyColumns As New List(Of String)
    Public Property IncludedColumns As New List(Of String)
    Public Property IsClustered As Boolean
    Public Property IsPrimaryKey As Boolean

End Class

''' <summary>
''' A column type: its name as T-SQL writes it, the length in characters for character types (-1
''' for max), precision and scale. Values are held as Integer, Long, Boolean, Decimal, Double,
''' DateTime or String; Nothing is NULL.
''' </summary>
Public Class SqlType

    Public Property Name As String
    Public Property Length As Integer
    Public Property Precision As Integer
    Public Property Scale As Integer

    Public Shared Function FromReference(reference As DataTypeReference) As SqlType
        Dim sqlReference As SqlDataTypeReference = TryCast(reference, SqlDataTypeReference)

        If sqlReference Is Nothing Then
            Throw SqlError.Unsupported("il tipo " & reference.Name.BaseIdentifier.Value)
        End If

        Dim t As New SqlType With {.Name = sqlReference.SqlDataTypeOption.ToString().ToLowerInvariant()}
        Dim arguments As New List(Of Integer)

        For Each literal As Literal In sqlReference.Parameters
            arguments.Add(If(TypeOf literal Is MaxLiteral, -1, Integer.Parse(literal.Value, CultureInfo.InvariantCulture)))
        Next

        Select Case t.Name
            Case "int", "bigint", "smallint", "tinyint", "bit", "float", "real", "datetime", "smalldatetime", "date"
            Case "decimal", "numeric"
                t.Precision = If(arguments.Count > 0, arguments(0), 18)
                t.Scale = If(arguments.Count > 1, arguments(1), 0)
            Case "money", "smallmoney"
                t.Scale = 4
            Case "datetime2"
                t.Scale = If(arguments.Count > 0, arguments(0), 7)
            Case "char", "varchar", "nchar", "nvarchar"
                t.Length = If(arguments.Count > 0, arguments(0), 1)
            Case Else
                Throw SqlError.Unsupported("il tipo " & t.Name)
        End Select

        Return t
    End Function

    ''' <summary>Only max types are refused as index keys here (error 1919).</summary>
    Public ReadOnly Property IsMax As Boolean
        Get
            Return Length = -1
        End Get
    End Property

    ''' <summary>The bytes COL_LENGTH reports: -1 for max types.</summary>
    Public Function StorageLength() As Integer
        Select Case Name
            Case "int", "smallmoney", "real", "smalldatetime" : Return 4
            Case "bigint", "money", "float", "datetime" : Return 8
            Case "smallint" : Return 2
            Case "tinyint", "bit" : Return 1
            Case "date" : Return 3
            Case "decimal", "numeric"
                Return If(Precision <= 9, 5, If(Precision <= 19, 9, If(Precision <= 28, 13, 17)))
            Case "datetime2"
                Return If(Scale < 3, 6, If(Scale < 5, 7, 8))
            Case "nchar", "nvarchar"
                Return If(IsMax, -1, Length * 2)
            Case Else
                Return Length
        End Select
    End Function

    ''' <summary>Converts a value to this type as an assignment or CONVERT would.</summary>
    Public Function Convert(value As Object) As Object
        If value Is Nothing Then Return Nothing

        Select Case Name
            Case "int", "smallint", "tinyint", "bigint"
                Dim whole As Decimal = Decimal.Truncate(ToDecimal(value, Name))
                If Name = "bigint" Then
                    If whole < Long.MinValue OrElse whole > Long.MaxValue Then Throw Overflow()
                    Return CLng(whole)
                End If
                If whole < Integer.MinValue OrElse whole > Integer.MaxValue Then Throw Overflow()
                Return CInt(whole)
            Case "bit"
                If TypeOf value Is String AndAlso Boolean.TryParse(CStr(value).Trim(), Nothing) Then
                    Return Boolean.Parse(CStr(value).Trim())
                End If
                Return ToDecimal(value, Name) <> 0
            Case "decimal", "numeric", "money", "smallmoney"
                Return Math.Round(ToDecimal(value, Name), Scale)
            Case "float", "real"
                Return System.Convert.ToDouble(ToDecimal(value, Name))
            Case "datetime", "smalldatetime", "date", "datetime2"
                Dim moment As DateTime
                If TypeOf value Is DateTime Then
                    moment = CDate(value)
                ElseIf Not DateTime.TryParse(CStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, moment) Then
                    Throw ConversionFailed(value)
                End If
                If Name = "date" Then Return moment.Date
                If Name = "datetime2" Then
                    Dim unit As Long = CLng(Math.Pow(10, 7 - Scale))
                    Return New DateTime(((moment.Ticks + unit \ 2) \ unit) * unit)
                End If
                Return moment
            Case Else
                Dim text As String = If(TypeOf value Is Boolean, If(CBool(value), "1", "0"), System.Convert.ToString(value, CultureInfo.InvariantCulture))
                If Not IsMax AndAlso text.Length > Length Then
                    Throw New SqlError(8152, 16, "String or binary data would be truncated.")
                End If
                Return text
        End Select
    End Function

    Private Function Overflow() As SqlError
        Return New SqlError(8115, 16, "Arithmetic overflow error converting expression to data type " & Name & ".")
    End Function

    Private Function ConversionFailed(value As Object) As SqlError
        Return New SqlError(245, 16, "Conversion failed when converting the value '" & System.Convert.ToString(value, CultureInfo.InvariantCulture) & "' to data type " & Name & ".")
    End Function

    ''' <summary>Numeric view of a value; a bit counts as 0 or 1, text must hold a number.</summary>
    Public Shared Function ToDecimal(value As Object, Optional typeName As String = "numeric") As Decimal
        If TypeOf value Is Boolean Then Return If(CBool(value), 1D, 0D)

        If TypeOf value Is String Then
            Dim parsed As Decimal
            If Decimal.TryParse(CStr(value).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then Return parsed
            Throw New SqlError(245, 16, "Conversion failed when converting the nvarchar value '" & CStr(value) & "' to data type " & typeName & ".")
        End If

        If TypeOf value Is DateTime Then
            Throw New SqlError(529, 16, "Explicit conversion from data type datetime2 to " & typeName & " is not allowed.")
        End If

        Return System.Convert.ToDecimal(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Compares two values as SQL Server would under a case-insensitive collation: Nothing when
    ''' either is NULL, text ignoring case and trailing spaces, dates as dates, the rest as numbers.
    ''' </summary>
    Public Shared Function Compare(left As Object, right As Object) As Integer?
        If left Is Nothing OrElse right Is Nothing Then Return Nothing

        If TypeOf left Is String AndAlso TypeOf right Is String Then
            Return String.Compare(CStr(left).TrimEnd(), CStr(right).TrimEnd(), StringComparison.OrdinalIgnoreCase)
        End If

        If TypeOf left Is DateTime OrElse TypeOf right Is DateTime Then
            Dim datetime2 As New SqlType With {.Name = "datetime2", .Scale = 7}
            Return DateTime.Compare(CDate(datetime2.Convert(left)), CDate(datetime2.Convert(right)))
        End If

        Return Decimal.Compare(ToDecimal(left), ToDecimal(right))
    End Function

End Class
