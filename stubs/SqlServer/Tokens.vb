' Part of the SQL Server stand-in (see Program.vb): the TDS tokens of its responses.
''' <summary>
''' Builds the token stream of one TDS response (little-endian, as TDS wants it).
''' </summary>
Public Class Tokens
    ''' <summary>
    ''' This one collation is sent for every text column and for the database, whatever SQLite
    ''' holds, while SQL Server reports each column's own collation.
    ''' </summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' Latin1_General, CI_AS, code page 1252
    Public Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Private ReadOnly buffer As New MemoryStream
    Public ReadOnly W As New BinaryWriter(buffer, Encoding.Unicode)

    Public Function ToArray() As Byte()
        Return buffer.ToArray()
    End Function

    Public Sub BVarChar(ByVal text As String)
        W.Write(CByte(text.Length))
        W.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As UShort, Optional ByVal command As UShort = 0, Optional ByVal count As Long = 0)
        W.Write(token)
        W.Write(status)
        W.Write(command)
        W.Write(count)
    End Sub

    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + newValue.Length + oldValue.Length))
        W.Write(type)
        W.Write(CByte(newValue.Length)) : W.Write(newValue)
        W.Write(CByte(oldValue.Length)) : W.Write(oldValue)
    End Sub

    ''' <summary>An ENVCHANGE whose values are B_VARCHAR text (database, packet size).</summary>
    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String)
        W.Write(CByte(&HE3))
        W.Write(CUShort(3 + 2 * newValue.Length))
        W.Write(type)
        BVarChar(newValue)
        W.Write(CByte(0))
    End Sub

    Public Sub LoginAck()
        Const name As String = "SQL Server stand-in"
        W.Write(CByte(&HAD))
        W.Write(CUShort(10 + 2 * name.Length))
        W.Write(CByte(1))
        W.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
        BVarChar(name)
        ' The server name and program version are fixed here, not those of a SQL Server install.
        W.Write(New Byte() {15, 0, &H7, &HD0})
    End Sub

    Public Sub [Error](ByVal number As Integer, ByVal severity As Byte, ByVal message As String)
        W.Write(CByte(&HAA))
        W.Write(CUShort(2 + 4 + 1 + 1 + 2 * message.Length + 1 + 1 + 4))
        W.Write(number)
        W.Write(CByte(1))
        W.Write(severity)
        W.Write(CUShort(message.Length)) : W.Write(Encoding.Unicode.GetBytes(message))
        W.Write(CByte(0)) ' server name
        W.Write(CByte(0)) ' procedure name
        ' The line number is always 1, where SQL Server gives the line of the failing statement.
        W.Write(1)
    End Sub

    Public Sub ReturnStatus(ByVal value As Integer)
        W.Write(CByte(&H79))
        W.Write(value)
    End Sub

    ''' <summary>An int output parameter, as sp_prepexec and sp_prepare hand back their handle.</summary>
    Public Sub ReturnValue(ByVal ordinal As UShort, ByVal name As String, ByVal value As Integer)
        W.Write(CByte(&HAC))
        W.Write(ordinal)
        BVarChar(name)
        W.Write(CByte(1))
        W.Write(0UI)
        W.Write(CUShort(0))
        W.Write(New Byte() {&H26, 4, 4})
        W.Write(value)
    End Sub

    Public Sub ColMetadata(ByVal columns As List(Of Column))
        W.Write(CByte(&H81))
        W.Write(CUShort(columns.Count))
        For Each c In columns
            W.Write(0UI)
            ' Every column is reported as nullable, even one declared NOT NULL, unlike SQL Server.
            W.Write(CUShort(If(c.Table Is Nothing, &H1, &H9))) ' nullable; updatable (unknown, as SQL Server says) when it comes from a table
            W.Write(c.TdsType)
            Select Case c.TdsType
                Case &HA7, &HAF, &HE7, &HEF
                    W.Write(CUShort(c.MaxLength)) : W.Write(Collation)
                Case Else
                    W.Write(CByte(c.MaxLength))
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ''' <summary>TABNAME and COLINFO, the browse-mode information behind GetSchemaTable's key columns.</summary>
    Public Sub BrowseInfo(ByVal table As String, ByVal columns As List(Of Column))
        W.Write(CByte(&HA4))
        W.Write(CUShort(3 + 2 * table.Length))
        W.Write(CByte(1))
        W.Write(CUShort(table.Length)) : W.Write(Encoding.Unicode.GetBytes(table))
        W.Write(CByte(&HA5))
        W.Write(CUShort(3 * columns.Count))
        For i = 0 To columns.Count - 1
            W.Write(CByte(i + 1))
            W.Write(CByte(If(columns(i).Table Is Nothing, 0, 1)))
            W.Write(CByte(If(columns(i).Table Is Nothing, &H4, If(columns(i).IsKey, &H8, 0))))
        Next
    End Sub

    Public Sub Row(ByVal columns As List(Of Column), ByVal values As Object())
        W.Write(CByte(&HD1))
        For i = 0 To columns.Count - 1
            columns(i).WriteValue(W, values(i))
        Next
    End Sub
End Class
