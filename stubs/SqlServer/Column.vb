' Part of the SQL Server stand-in (see Program.vb): SQL Server's column types for SQLite's results.

''' <summary>
''' One result column, typed as SQL Server would type it from the column's declared type in SQLite,
''' so that GetDataTypeName gives SQL Server's names.
''' </summary>
Public Class Column
    Public Name As String
    Public TdsType As Byte
    Public MaxLength As Integer
    Public Table As String
    Public IsKey As Boolean
    Private padTo As Integer

    Public Shared ReadOnly Epoch As New Date(1900, 1, 1)

    ''' <summary>declared: SQLite's declared type ("" for an expression); sample: a value from the rows.</summary>
    Public Sub New(ByVal name As String, ByVal declared As String, ByVal sample As Object)
        Me.Name = name
        Dim m = Regex.Match(declared.ToLowerInvariant(), "^\s*(\w+)\s*(?:\(\s*(\d+))?")
        Dim size = If(m.Groups(2).Success, Integer.Parse(m.Groups(2).Value), 0)
        Dim base = m.Groups(1).Value
        If base = "" Then
            base = If(TypeOf sample Is Long OrElse TypeOf sample Is Integer OrElse sample Is Nothing, "int",
                   If(TypeOf sample Is Double, "float", If(TypeOf sample Is Date, "datetime", "nvarchar")))
        End If
        Select Case base
            Case "int", "integer" : TdsType = &H26 : MaxLength = 4
            Case "smallint" : TdsType = &H26 : MaxLength = 2
            Case "bigint" : TdsType = &H26 : MaxLength = 8
            Case "bit" : TdsType = &H68 : MaxLength = 1
            ' Decimal and numeric values go out here as 8-byte floats, unlike SQL Server, which
            ' sends them as decimal with their precision and scale.
            Case "float", "real", "double", "decimal", "numeric" : TdsType = &H6D : MaxLength = 8
            ' A date column goes out here as datetime with a time part, unlike SQL Server, which
            ' sends its date type without one.
            Case "datetime", "date" : TdsType = &H6F : MaxLength = 8
            Case "varchar", "text" : TdsType = &HA7 : MaxLength = If(size > 0 And size <= 8000, size, 8000)
            Case "char" : TdsType = &HAF : MaxLength = If(size > 0 And size <= 8000, size, 1) : padTo = MaxLength
            Case "nchar" : TdsType = &HEF : MaxLength = 2 * If(size > 0 And size <= 4000, size, 1) : padTo = MaxLength \ 2
            Case Else : TdsType = &HE7 : MaxLength = 2 * If(size > 0 And size <= 4000, size, 4000)
        End Select
    End Sub

    Public Sub WriteValue(ByVal w As BinaryWriter, ByVal value As Object)
        Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case TdsType
            Case &HA7, &HAF, &HE7, &HEF
                If isNull Then w.Write(&HFFFFUS) : Return
                Dim text = Convert.ToString(value, CultureInfo.InvariantCulture).PadRight(padTo)
                Dim bytes = If(TdsType = &HE7 Or TdsType = &HEF, Encoding.Unicode.GetBytes(text), Tokens.Ansi.GetBytes(text))
                w.Write(CUShort(bytes.Length)) : w.Write(bytes)
                Return
        End Select
        If isNull Then w.Write(CByte(0)) : Return
        w.Write(CByte(MaxLength))
        Select Case TdsType
            Case &H26
                Dim number = Convert.ToInt64(value, CultureInfo.InvariantCulture)
                If MaxLength = 2 Then w.Write(CShort(number)) Else If MaxLength = 4 Then w.Write(CInt(number)) Else w.Write(number)
            Case &H68 : w.Write(CByte(If(Convert.ToBoolean(value, CultureInfo.InvariantCulture), 1, 0)))
            Case &H6D : w.Write(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            Case &H6F
                Dim d = If(TypeOf value Is Date, CDate(value), Date.Parse(CStr(value), CultureInfo.InvariantCulture))
                w.Write(CInt((d.Date - Epoch).TotalDays))
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub
End Class
