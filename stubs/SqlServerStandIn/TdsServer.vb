' Stand-in for Microsoft SQL Server, for the library's direct mode, which talks TDS through
' SqlClient. It is not SQL Server: a TDS 7.4 server on 127.0.0.1 that hands the SQL work to
' SQLite (Mono.Data.Sqlite) in one database file, with only what SqlClient's calls need: PRELOGIN
' without encryption, one SQL login, SQL batches (statements separated by ";"), sp_executesql,
' stored procedures, transactions, ATTENTION, and SQL Server's error numbers where SQLite tells
' the cause. Settings: StandInSettings (App.config, or Key=Value arguments).
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Accepts connections on 127.0.0.1 and gives each its own session and SQLite connection.
''' </summary>
Public Class TdsServer
    Implements IDisposable

    Private ReadOnly m_settings As StandInSettings
    Private ReadOnly m_sessions As New List(Of TdsSession)
    Private m_listener As TcpListener
    Private m_nextSpid As Integer = 51

    Public Sub New(ByVal settings As StandInSettings)
        m_settings = settings
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        SqlEngine.PrepareDatabase(m_settings)
        m_listener = New TcpListener(IPAddress.Loopback, m_settings.Port)
        m_listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient
            Try
                client = m_listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Dim session As New TdsSession(client, m_settings, Interlocked.Increment(m_nextSpid))
            SyncLock m_sessions
                m_sessions.Add(session)
            End SyncLock
            session.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Stops listening and drops every connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Stop()
        SyncLock m_sessions
            For Each session As TdsSession In m_sessions
                session.Close()
            Next
            m_sessions.Clear()
        End SyncLock
    End Sub

End Class
