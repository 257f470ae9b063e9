' Part of the stand-in for Microsoft SQL Server (see TdsServer.vb).
''' <summary>
''' Builds the tokens of one TDS response (MS-TDS 2.2.7) and sends them as packets of type 4.
''' </summary>
Friend Class TdsWriter
    Private ReadOnly m_buffer As New MemoryStream
    Private ReadOnly m_out As New BinaryWriter(m_buffer, Encoding.Unicode)

    ''' <summary>SQL_Latin1_General_CP1_CI_AS</summary>
    Friend Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Friend Const DONE_MORE As UShort = &H1
    Friend Const DONE_ERROR As UShort = &H2
    Friend Const DONE_COUNT As UShort = &H10
    Friend Const DONE_ATTN As UShort = &H20

    Friend Const TOKEN_DONE As Byte = &HFD
    Friend Const TOKEN_DONEPROC As Byte = &HFE
    Friend Const TOKEN_DONEINPROC As Byte = &HFF

    Friend Sub Bytes(ByVal data As Byte())
        m_out.Write(data)
    End Sub

    Friend Sub [Byte](ByVal value As Byte)
        m_out.Write(value)
    End Sub

    Friend Sub UInt16(ByVal value As Integer)
        m_out.Write(CUShort(value))
    End Sub

    Friend Sub Int(ByVal value As Integer)
        m_out.Write(value)
    End Sub

    ''' <summary>A string with a one-byte character count.</summary>
    Friend Sub BVarChar(ByVal value As String)
        m_out.Write(CByte(value.Length))
        m_out.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    ''' <summary>A string with a two-byte character count.</summary>
    Friend Sub UsVarChar(ByVal value As String)
        m_out.Write(CUShort(value.Length))
        m_out.Write(Encoding.Unicode.GetBytes(value))
    End Sub

    Friend Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        m_out.Write(token)
        m_out.Write(CUShort(status))
        m_out.Write(CUShort(curCmd))
        m_out.Write(count)
    End Sub

    ''' <summary>An ENVCHANGE whose new and old values are strings.</summary>
    Friend Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        m_out.Write(CByte(&HE3))
        m_out.Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
        m_out.Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    ''' <summary>An ENVCHANGE whose new and old values are byte strings.</summary>
    Friend Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        m_out.Write(CByte(&HE3))
        m_out.Write(CUShort(3 + newValue.Length + oldValue.Length))
        m_out.Write(type)
        m_out.Write(CByte(newValue.Length))
        m_out.Write(newValue)
        m_out.Write(CByte(oldValue.Length))
        m_out.Write(oldValue)
    End Sub

    Friend Sub [Error](ByVal number As Integer, ByVal errorClass As Byte, ByVal message As String, ByVal serverName As String, ByVal procName As String)
        m_out.Write(CByte(&HAA))
        m_out.Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * serverName.Length + 1 + 2 * procName.Length + 4))
        m_out.Write(number)
        ' The state is always 1 here, and the line number written at the end is always 1. SQL
        ' Server reports the line of the statement that failed.
        m_out.Write(CByte(1))
        m_out.Write(errorClass)
        UsVarChar(message)
        BVarChar(serverName)
        BVarChar(procName)
        m_out.Write(1)
    End Sub

    Friend Sub ColMetadata(ByVal columns As IList(Of ResultColumn))
        m_out.Write(CByte(&H81))
        m_out.Write(CUShort(columns.Count))
        For Each column As ResultColumn In columns
            ' UserType 0 and flags 0x0001 (nullable) go out for every column. SQL Server sets
            ' nullability, identity and updatability column by column.
            m_out.Write(0)
            m_out.Write(CUShort(1))
            TypeInfo(column)
            BVarChar(column.Name)
        Next
    End Sub

    Friend Sub Row(ByVal columns As IList(Of ResultColumn), ByVal values As Object())
        m_out.Write(CByte(&HD1))
        For i As Integer = 0 To columns.Count - 1
            Value(columns(i), values(i))
        Next
    End Sub

    ''' <summary>An output parameter's value after a procedure call.</summary>
    Friend Sub ReturnValue(ByVal ordinal As Integer, ByVal name As String, ByVal column As ResultColumn, ByVal v As Object)
        m_out.Write(CByte(&HAC))
        m_out.Write(CUShort(ordinal))
        BVarChar(name)
        m_out.Write(CByte(1))
        m_out.Write(0)
        m_out.Write(CUShort(0))
        TypeInfo(column)
        Value(column, v)
    End Sub

    Friend Sub TypeInfo(ByVal column As ResultColumn)
        Select Case Type.GetTypeCode(column.Type)
            Case TypeCode.Int16 : m_out.Write(New Byte() {&H26, 2})
            Case TypeCode.Int32 : m_out.Write(New Byte() {&H26, 4})
            Case TypeCode.Int64 : m_out.Write(New Byte() {&H26, 8})
            Case TypeCode.Boolean : m_out.Write(New Byte() {&H68, 1})
            ' Decimals are always announced with precision 38, whatever the column was declared
            ' as.
            Case TypeCode.Decimal : m_out.Write(New Byte() {&H6A, 17, 38, column.Scale})
            Case TypeCode.Double : m_out.Write(New Byte() {&H6D, 8})
            ' Every DateTime column goes out as the 8-byte datetime type. SQL Server would send
            ' date, time, datetime2 or smalldatetime columns as their own types.
            Case TypeCode.DateTime : m_out.Write(New Byte() {&H6F, 8})
            Case TypeCode.String
                m_out.Write(New Byte() {&HE7, &HFF, &HFF})
                m_out.Write(Collation)
            Case Else
                If column.Type Is GetType(Guid) Then
                    m_out.Write(New Byte() {&H24, 16})
                Else
                    m_out.Write(New Byte() {&HA5, &HFF, &HFF})
                End If
        End Select
    End Sub

    ''' <summary>One value in the form TypeInfo announced: a length byte for the fixed types, PLP
    ''' chunks for strings and binaries.</summary>
    Friend Sub Value(ByVal column As ResultColumn, ByVal v As Object)
        Dim isPlp As Boolean = column.Type Is GetType(String) OrElse column.Type Is GetType(Byte())
        If v Is Nothing OrElse IsDBNull(v) Then
            If isPlp Then m_out.Write(ULong.MaxValue) Else m_out.Write(CByte(0))
            Return
        End If
        Select Case Type.GetTypeCode(column.Type)
            Case TypeCode.Int16 : m_out.Write(CByte(2)) : m_out.Write(CShort(v))
            Case TypeCode.Int32 : m_out.Write(CByte(4)) : m_out.Write(CInt(v))
            Case TypeCode.Int64 : m_out.Write(CByte(8)) : m_out.Write(CLng(v))
            Case TypeCode.Boolean : m_out.Write(CByte(1)) : m_out.Write(CByte(If(CBool(v), 1, 0)))
            Case TypeCode.Double : m_out.Write(CByte(8)) : m_out.Write(CDbl(v))
            Case TypeCode.Decimal
                Dim d As SqlTypes.SqlDecimal = New SqlTypes.SqlDecimal(CDec(v))
                d = SqlTypes.SqlDecimal.AdjustScale(d, column.Scale - d.Scale, True)
                m_out.Write(CByte(17))
                m_out.Write(CByte(If(d.IsPositive, 1, 0)))
                For Each part As Integer In d.Data
                    m_out.Write(part)
                Next
            Case TypeCode.DateTime
                Dim dt As DateTime = CDate(v)
                Dim days As Integer = CInt((dt.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks As Long = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                m_out.Write(CByte(8)) : m_out.Write(days) : m_out.Write(CUInt(ticks))
            Case Else
                Dim data As Byte()
                If TypeOf v Is Guid Then
                    m_out.Write(CByte(16)) : m_out.Write(DirectCast(v, Guid).ToByteArray())
                    Return
                ElseIf column.Type Is GetType(String) Then
                    data = Encoding.Unicode.GetBytes(v.ToString())
                Else
                    data = DirectCast(v, Byte())
                End If
                m_out.Write(CULng(data.Length))
                If data.Length > 0 Then m_out.Write(data.Length) : m_out.Write(data)
                m_out.Write(0)
        End Select
    End Sub

    ''' <summary>
    ''' Sends what was written as one message of the given packet type, split into packets of at
    ''' most packetSize bytes, and empties the buffer.
    ''' </summary>
    Friend Sub Send(ByVal stream As Stream, ByVal packetType As Byte, ByVal packetSize As Integer, ByVal spid As Integer)
        Dim data As Byte() = m_buffer.ToArray()
        Dim room As Integer = packetSize - 8
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim count As Integer = Math.Min(room, data.Length - offset)
            Dim last As Boolean = offset + count >= data.Length
            Dim header As Byte() = {packetType, CByte(If(last, 1, 0)), CByte((count + 8) >> 8), CByte((count + 8) And &HFF), CByte(spid >> 8), CByte(spid And &HFF), packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, count)
            offset += count
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
        stream.Flush()
        m_buffer.SetLength(0)
    End Sub

End Class

''' <summary>
''' A column of a result set: its name, the CLR type that decides its TDS type, and the scale of a
''' decimal column.
''' </summary>
Friend Class ResultColumn
    Public Name As String
    Public Type As Type
    Public Scale As Byte
End Class
