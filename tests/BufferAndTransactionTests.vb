''' <summary>
''' The exec buffer's one transaction, and the caller's own transactions, against the SQL Server
''' stand-in.
''' </summary>
<Collection("SqlServer")>
Public Class BufferAndTransactionTests
    Private ReadOnly m_sql As SqlServerFixture

    Public Sub New(ByVal sql As SqlServerFixture)
        m_sql = sql
    End Sub

    <Fact>
    Public Sub ExecBuffer_RunsEveryStatementInOneTransaction()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            ' Statements are only queued here; nothing reaches the server until ExecBuffer runs,
            ' which is why ExecBufferGet still counts two afterwards.
            Assert.True(engine.ExecBufferAdd("INSERT INTO " & film & " (Id, Title) VALUES (3, N'Coco')"))
            Assert.True(engine.ExecBufferAdd("UPDATE " & film & " SET Seen = 1"))
            Assert.Equal(2, engine.ExecBufferGet().Count)
            Assert.True(engine.ExecBuffer())
            ' The rows-affected total is summed over the batch: the insert adds one row, and the
            ' update then touches all three rows (the table's two plus the new one), so the total
            ' is 1 + 3 = 4.
            Assert.Equal(4, engine.ExecBufferRowsAffected)
            ' A successful run empties the buffer, so the next ExecBufferAdd starts from nothing.
            Assert.Equal(0, engine.ExecBufferGet().Count)
            Assert.Equal(3, engine.GetValue("SELECT COUNT(*) FROM " & film & " WHERE Seen = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub ExecBuffer_RollsEverythingBackWhenAStatementFails()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            engine.ExecBufferAdd("INSERT INTO " & film & " (Id, Title) VALUES (3, N'Coco')")
            ' Id 1 is already in the fresh table, so this insert fails, and the first insert is
            ' undone with it, which leaves the count at two.
            engine.ExecBufferAdd("INSERT INTO " & film & " (Id, Title) VALUES (1, N'Duplicate')")
            Assert.False(engine.ExecBuffer())
            ' On failure the total is set to -999 rather than the partial count, and the
            ' statements stay queued so the batch can be run again.
            Assert.Equal(-999, engine.ExecBufferRowsAffected)
            Assert.Equal(2, engine.ExecBufferGet().Count)
            ' The buffer point is the zero-based index of the failing statement, so the second
            ' statement is point 1.
            Assert.Contains(engine.GetLogEntryList(), Function(entry) entry.Contains("Exec Buffer Error Encountered at Buffer Point: 1"))
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))

            ' The next ExecBufferAdd starts a new batch; a statement that changes no row fails it.
            engine.ExecBufferAdd("DELETE FROM " & film & " WHERE Id = 1")
            engine.ExecBufferAdd("DELETE FROM " & film & " WHERE Id = 9")
            Assert.Equal(2, engine.ExecBufferGet().Count)
            ' Run with 1, the batch fails because the delete of Id 9 changes no row, and the
            ' delete of Id 1 is rolled back with it.
            Assert.False(engine.ExecBuffer(1))
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
            ' The failed run kept both deletes queued, so this reruns them; with 0 the no-row
            ' delete no longer fails the batch, and one row is removed.
            Assert.True(engine.ExecBuffer(0))
            Assert.Equal(1, engine.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

    <Fact>
    Public Sub ExecBufferSetAndClear_ReplaceAndEmptyTheBuffer()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Assert.True(engine.ExecBufferSet(New ArrayList From {"DELETE FROM " & film}))
            ' Clearing drops the queued DELETE, and running the now empty buffer still returns
            ' True with both rows intact.
            Assert.True(engine.ExecBufferClear())
            Assert.True(engine.ExecBuffer())
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
            Assert.True(engine.ExecBufferSet(New ArrayList From {"DELETE FROM " & film}))
            Assert.True(engine.ExecBuffer())
            Assert.Equal(0, engine.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

    <Fact>
    Public Sub Transactions_CommitKeepsAndRollbackUndoesTheWork()
        ' The second engine has its own connection, so it only sees what the first engine's
        ' transaction has committed.
        Using engine As DCEngine = m_sql.NewEngine(), other As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Assert.True(engine.BeginTransaction())
            Assert.True(engine.Exec("DELETE FROM " & film & " WHERE Id = 1"))
            Assert.Equal(1, engine.GetValue("SELECT COUNT(*) FROM " & film))
            ' The other connection still counts two rows while the delete is uncommitted, even
            ' though the first engine already sees one.
            Assert.Equal(2, other.GetValue("SELECT COUNT(*) FROM " & film))
            Assert.True(engine.RollBackTransaction())
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))

            Assert.True(engine.BeginTransaction())
            Assert.True(engine.Exec("DELETE FROM " & film & " WHERE Id = 1"))
            Assert.True(engine.CommitTransaction())
            ' A second commit has no open transaction to finish, so it returns False.
            Assert.False(engine.CommitTransaction())
            Assert.Equal(1, other.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

    <Fact>
    Public Sub Exec_ErrorInsideATransaction_RollsTheTransactionBack()
        Using engine As DCEngine = m_sql.NewEngine()
            Dim film As String = m_sql.NewFilmTable(engine)
            Assert.True(engine.BeginTransaction())
            Assert.True(engine.Exec("DELETE FROM " & film & " WHERE Id = 2"))
            ' The duplicate Id makes the insert fail, and the engine rolls back the whole open
            ' transaction, so the earlier delete of Id 2 is undone too and the count is back to
            ' two.
            Assert.False(engine.Exec("INSERT INTO " & film & " (Id, Title) VALUES (1, N'Duplicate')"))
            Assert.Contains(engine.GetLogEntryList(), Function(entry) entry.Contains("open transaction state which was rolled back"))
            Assert.Equal(2, engine.GetValue("SELECT COUNT(*) FROM " & film))
        End Using
    End Sub

End Class
