' Part of the stand-in for Microsoft SQL Server (see TdsServer.vb).
''' <summary>
''' Reads the payload of one client message: the LOGIN7 fields, ALL_HEADERS, and RPC parameters
''' with their TYPE_INFO (MS-TDS 2.2.5).
''' </summary>
Friend Class TdsReader
    Private ReadOnly m_data As Byte()
    Private m_pos As Integer

    Friend Sub New(ByVal data As Byte())
        m_data = data
    End Sub

    Friend ReadOnly Property Position As Integer
        Get
            Return m_pos
        End Get
    End Property

    Friend ReadOnly Property AtEnd As Boolean
        Get
            Return m_pos >= m_data.Length
        End Get
    End Property

    Friend Function Peek() As Byte
        Return m_data(m_pos)
    End Function

    Friend Function [Byte]() As Byte
        m_pos += 1
        Return m_data(m_pos - 1)
    End Function

    Friend Function UInt16() As Integer
        m_pos += 2
        Return BitConverter.ToUInt16(m_data, m_pos - 2)
    End Function

    Friend Function Int() As Integer
        m_pos += 4
        Return BitConverter.ToInt32(m_data, m_pos - 4)
    End Function

    Friend Function [Long]() As Long
        m_pos += 8
        Return BitConverter.ToInt64(m_data, m_pos - 8)
    End Function

    Friend Function Bytes(ByVal count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Array.Copy(m_data, m_pos, result, 0, count)
        m_pos += count
        Return result
    End Function

    Friend Function Unicode(ByVal chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(2 * chars))
    End Function

    ''' <summary>A string at an offset and length (in characters) given at fieldPos, as LOGIN7 has them.</summary>
    Friend Function LoginField(ByVal fieldPos As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(m_data, fieldPos)
        Dim chars As Integer = BitConverter.ToUInt16(m_data, fieldPos + 2)
        Return Encoding.Unicode.GetString(m_data, offset, 2 * chars)
    End Function

    Friend Function PasswordField(ByVal fieldPos As Integer) As String
        Dim offset As Integer = BitConverter.ToUInt16(m_data, fieldPos)
        Dim chars As Integer = BitConverter.ToUInt16(m_data, fieldPos + 2)
        Dim raw(2 * chars - 1) As Byte
        For i As Integer = 0 To raw.Length - 1
            Dim b As Integer = m_data(offset + i) Xor &HA5
            raw(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Return Encoding.Unicode.GetString(raw)
    End Function

    Friend Sub SkipAllHeaders()
        m_pos += BitConverter.ToInt32(m_data, m_pos)
    End Sub

    ''' <summary>
    ''' One RPC parameter value after its TYPE_INFO, as the CLR value it holds (DBNull for NULL).
    ''' </summary>
    Friend Function TypedValue() As Object
        Dim type As Byte = [Byte]()
        Dim maxLen As Integer
        Dim scale As Integer
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                maxLen = [Byte]()
            Case &H6A, &H6C
                maxLen = [Byte]()
                ' The precision byte is read and dropped. Every decimal parameter is then built
                ' with precision 38, where SQL Server keeps the precision the parameter declares.
                [Byte]()
                scale = [Byte]()
            Case &HE7, &HEF, &HA7, &HAF
                maxLen = UInt16()
                m_pos += 5
            Case &HA5, &HAD
                maxLen = UInt16()
            Case Else
                ' Only the types listed above are read, and any other TDS type throws. SQL Server
                ' also takes parameters of other types, such as date, time, datetime2 and
                ' datetimeoffset (0x28 to 0x2B).
                Throw New NotSupportedException("The stand-in does not take parameters of TDS type 0x" & type.ToString("X2") & ".")
        End Select
        If maxLen = &HFFFF AndAlso (type = &HE7 OrElse type = &HA7 OrElse type = &HA5) Then
            Dim plp As Byte() = ReadPlp()
            If plp Is Nothing Then Return DBNull.Value
            If type = &HA5 Then Return plp
            Return If(type = &HE7, Encoding.Unicode.GetString(plp), Encoding.GetEncoding(1252).GetString(plp))
        End If

        Dim length As Integer
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                length = UInt16()
                If length = &HFFFF Then Return DBNull.Value
            Case Else
                length = [Byte]()
                If length = 0 Then Return DBNull.Value
        End Select

        Select Case type
            Case &H26
                Select Case length
                    Case 1 : Return CInt([Byte]())
                    Case 2 : m_pos += 2 : Return BitConverter.ToInt16(m_data, m_pos - 2)
                    Case 4 : Return Int()
                    Case Else : Return [Long]()
                End Select
            Case &H68
                Return [Byte]() <> 0
            Case &H6A, &H6C
                Dim positive As Boolean = [Byte]() = 1
                Dim magnitude As Byte() = Bytes(length - 1)
                Dim parts(3) As Integer
                For i As Integer = 0 To magnitude.Length \ 4 - 1
                    parts(i) = BitConverter.ToInt32(magnitude, 4 * i)
                Next
                Return New SqlTypes.SqlDecimal(38, CByte(scale), positive, parts).Value
            Case &H6D
                If length = 4 Then Return CDbl(BitConverter.ToSingle(Bytes(4), 0))
                Return BitConverter.ToDouble(Bytes(8), 0)
            Case &H6E
                If length = 4 Then Return Int() / 10000D
                Dim high As Long = Int()
                Return ((high << 32) Or (Int() And &HFFFFFFFFL)) / 10000D
            Case &H6F
                If length = 4 Then
                    Dim smallDays As Integer = UInt16()
                    Return New DateTime(1900, 1, 1).AddDays(smallDays).AddMinutes(UInt16())
                End If
                Dim days As Integer = Int()
                Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round((Int() And &HFFFFFFFFL) / 0.3))
            Case &H24
                Return New Guid(Bytes(16))
            Case &HE7, &HEF
                Return Encoding.Unicode.GetString(Bytes(length))
            Case &HA7, &HAF
                Return Encoding.GetEncoding(1252).GetString(Bytes(length))
            Case Else
                Return Bytes(length)
        End Select
    End Function

    ''' <summary>PLP chunks joined, or Nothing for a PLP NULL.</summary>
    Private Function ReadPlp() As Byte()
        Dim total As Long = [Long]()
        If total = -1 Then Return Nothing
        Dim result As New MemoryStream
        Do
            Dim chunk As Integer = Int()
            If chunk = 0 Then Exit Do
            result.Write(m_data, m_pos, chunk)
            m_pos += chunk
        Loop
        Return result.ToArray()
    End Function

End Class
