' Part of the stand-in for Microsoft SQL Server (see TdsServer.vb).
Imports System.Collections.Concurrent
Imports System.Net.Sockets

''' <summary>
''' One client connection. A reader thread takes the client's messages off the socket, so that an
''' ATTENTION can stop the statement that runs; the session thread answers them in order.
''' </summary>
Friend Class TdsSession
    Private Const PRELOGIN As Byte = 18
    Private Const LOGIN7 As Byte = 16
    Private Const SQL_BATCH As Byte = 1
    Private Const RPC As Byte = 3
    Private Const ATTENTION As Byte = 6
    Private Const TRANSACTION_MANAGER As Byte = 14
    Private Const TABULAR_RESULT As Byte = 4

    Private ReadOnly m_client As TcpClient
    Private ReadOnly m_stream As NetworkStream
    Private ReadOnly m_settings As StandInSettings
    Private ReadOnly m_spid As Integer
    Private ReadOnly m_messages As New BlockingCollection(Of TdsMessage)
    Private m_packetSize As Integer = 4096
    Private m_engine As SqlEngine
    Private m_attention As Integer

    Private Class TdsMessage
        Public Type As Byte
        Public Status As Byte
        Public Data As Byte()
    End Class

    Friend Sub New(ByVal client As TcpClient, ByVal settings As StandInSettings, ByVal spid As Integer)
        m_client = client
        m_client.NoDelay = True
        m_stream = client.GetStream()
        m_settings = settings
        m_spid = spid
    End Sub

    Friend Sub Start()
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        Dim worker As New Thread(AddressOf Run) With {.IsBackground = True}
        reader.Start()
        worker.Start()
    End Sub

    Friend Sub Close()
        m_client.Close()
    End Sub

    Private Sub ReadLoop()
        Try
            Do
                Dim message As TdsMessage = ReadMessage()
                If message Is Nothing Then Exit Do
                If message.Type = ATTENTION Then
                    Interlocked.Exchange(m_attention, 1)
                    If m_engine IsNot Nothing Then m_engine.Cancel()
                End If
                m_messages.Add(message)
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("Session {0} read: {1}", m_spid, ex.Message)
        End Try
        ' A client that went away stops what still runs for it.
        If m_engine IsNot Nothing Then m_engine.Cancel()
        m_messages.CompleteAdding()
    End Sub

    Private Function ReadMessage() As TdsMessage
        Dim message As TdsMessage = Nothing
        Dim data As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header, 8) Then Return Nothing
            Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
            Dim body(length - 9) As Byte
            If length > 8 AndAlso Not ReadExactly(body, length - 8) Then Return Nothing
            data.Write(body, 0, body.Length)
            If message Is Nothing Then message = New TdsMessage With {.Type = header(0), .Status = header(1)}
        Loop Until (header(1) And 1) = 1
        message.Data = data.ToArray()
        Return message
    End Function

    Private Function ReadExactly(ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim done As Integer = 0
        While done < count
            Dim n As Integer
            Try
                n = m_stream.Read(buffer, done, count - done)
            Catch ex As IOException When TypeOf ex.InnerException Is SocketException AndAlso
                    DirectCast(ex.InnerException, SocketException).SocketErrorCode = SocketError.Interrupted
                ' Mono lets a signal (its garbage collector's) break a blocking read: read again.
                Continue While
            End Try
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    Private Sub Run()
        Try
            For Each message As TdsMessage In m_messages.GetConsumingEnumerable()
                Dim response As New TdsWriter
                Select Case message.Type
                    Case PRELOGIN
                        WritePreLoginResponse(response)
                    Case LOGIN7
                        If Not Login(New TdsReader(message.Data), response) Then
                            response.Send(m_stream, TABULAR_RESULT, m_packetSize, m_spid)
                            Exit For
                        End If
                    Case ATTENTION
                        Interlocked.Exchange(m_attention, 0)
                        response.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ATTN, 0, 0)
                    Case SQL_BATCH, RPC, TRANSACTION_MANAGER
                        ' The reset flags come on the first request after the pool hands the
                        ' connection out again (0x10 keeps the transaction).
                        If (message.Status And &H8) <> 0 Then m_engine.ResetSession()
                        Dim reader As New TdsReader(message.Data)
                        reader.SkipAllHeaders()
                        Select Case message.Type
                            Case SQL_BATCH : m_engine.ExecuteBatch(reader.Unicode((message.Data.Length - reader.Position) \ 2), response)
                            Case RPC : m_engine.ExecuteRpc(reader, response)
                            Case Else : m_engine.ExecuteTransactionRequest(reader, response)
                        End Select
                        ' A cancelled request is answered only by the DONE of its ATTENTION.
                        If m_attention = 1 Then Continue For
                End Select
                response.Send(m_stream, TABULAR_RESULT, m_packetSize, m_spid)
            Next
        Catch ex As Exception
            Console.Error.WriteLine("Session {0}: {1}", m_spid, ex.Message)
        Finally
            If m_engine IsNot Nothing Then m_engine.Dispose()
            m_client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' This reply is the same whatever the client sends. It always says encryption is not supported
    ''' and MARS is off, so a client that requires encryption or MARS cannot connect. SQL Server can
    ''' offer both.
    ''' </summary>
    Private Sub WritePreLoginResponse(ByVal response As TdsWriter)
        ' VERSION 11.0.2100, ENCRYPTION not supported, INSTOPT, THREADID, MARS off.
        response.Bytes(New Byte() {
            0, 0, 26, 0, 6,
            1, 0, 32, 0, 1,
            2, 0, 33, 0, 1,
            3, 0, 34, 0, 0,
            4, 0, 34, 0, 1,
            &HFF,
            11, 0, &H8, &H34, 0, 0,
            2,
            0,
            0})
    End Sub

    Private Function Login(ByVal reader As TdsReader, ByVal response As TdsWriter) As Boolean
        Dim requestedPacketSize As Integer = BitConverter.ToInt32(reader.Bytes(12), 8)
        Dim user As String = reader.LoginField(40)
        Dim password As String = reader.PasswordField(44)
        Dim database As String = reader.LoginField(68)
        If user <> m_settings.Login OrElse password <> m_settings.Password Then
            response.Error(18456, 14, "Login failed for user '" & user & "'.", m_settings.ServerName, "")
            response.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
            Return False
        End If

        m_engine = New SqlEngine(m_settings)
        If requestedPacketSize >= 512 Then m_packetSize = requestedPacketSize
        ' The database name is not checked against the database file. Any name is accepted and
        ' echoed in the ENVCHANGE, where SQL Server refuses a login to a database that does not
        ' exist (error 4060).
        If database = "" Then database = "master"
        response.EnvChange(1, database, "master")
        response.EnvChange(7, TdsWriter.Collation, New Byte() {})
        response.EnvChange(4, m_packetSize.ToString(), "4096")
        ' LOGINACK: SQL interface, TDS 7.4, program name and version 11.0.2100.
        Dim progName As String = "Microsoft SQL Server"
        response.Byte(&HAD)
        response.UInt16(1 + 4 + 1 + 2 * progName.Length + 4)
        response.Bytes(New Byte() {1, &H74, 0, 0, 4})
        response.BVarChar(progName)
        response.Bytes(New Byte() {11, 0, &H8, &H34})
        response.Done(TdsWriter.TOKEN_DONE, 0, 0, 0)
        Return True
    End Function

End Class
