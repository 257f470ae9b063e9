' A caller of Calrevel.Data: connects to SQL Server (here, the stand-in), keeps a small table of
' films and reads it back. Arguments: server (host,port), database, login, password.
Module Program

    ''' <summary>
    ''' Returns 2 when fewer than four arguments are given, 1 when the connection cannot be opened,
    ''' and 0 otherwise. Any arguments after the fourth are ignored.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("Usage: Example.exe <server> <database> <login> <password>")
            Return 2
        End If

        ' The arguments fill the connection string in order, so a first argument of "db1,1433"
        ' becomes "Server=db1,1433;".
        Using engine As New DCEngine With {.ConnectionString = String.Format("Server={0};Database={1};User Id={2};Password={3};", args(0), args(1), args(2), args(3))}
            If Not engine.OpenConnection() Then
                Console.WriteLine("Could not connect: " & String.Join(Environment.NewLine, engine.GetLogEntryList()))
                Return 1
            End If
            Console.WriteLine("Connected to " & engine.GetConnectedServerName())

            ' Exec with only a statement passes 0 as its zero-row flag. These DDL statements
            ' therefore succeed even though they report no row count.
            engine.Exec("DROP TABLE IF EXISTS Film")
            engine.Exec("CREATE TABLE Film (Id INT PRIMARY KEY, Title NVARCHAR(100) NOT NULL, Opened DATETIME, Price MONEY)")

            Dim insert As New SQLInsertBuilder("Film")
            insert.SetFieldValue("Id", 1)
            insert.SetFieldValue("Title", "Up")
            insert.SetFieldValue("Opened", New DateTime(2009, 5, 29))
            insert.SetFieldValue("Price", 12.5D)
            engine.Exec(insert.ToString())

            Dim byParameters As New DCParameterisedQuery("INSERT INTO Film (Id, Title, Opened, Price) VALUES (@Id, @Title, @Opened, @Price)",
                New DCProcedureParam() {New DCProcedureParam("Id", 2), New DCProcedureParam("Title", "Cars"),
                                        New DCProcedureParam("Opened", New DateTime(2006, 6, 9)), New DCProcedureParam("Price", Nothing)})
            ' The call goes through IDcEngine, so the interface overload that accepts a
            ' DCParameterisedQuery is chosen.
            DirectCast(engine, IDcEngine).Exec(byParameters)

            ' These statements are only queued here. ExecBuffer later runs both in one
            ' transaction, so if the UPDATE fails, the insert of row 3 is rolled back too.
            engine.ExecBufferAdd("INSERT INTO Film (Id, Title) VALUES (3, N'Coco')")
            engine.ExecBufferAdd("UPDATE Film SET Price = 9.5 WHERE Price IS NULL")
            ' ExecBuffer runs before its row count is read, because the arguments are evaluated
            ' left to right. After a failed run the count reads -999.
            Console.WriteLine("ExecBuffer: {0}, rows affected {1}", engine.ExecBuffer(), engine.ExecBufferRowsAffected)

            ' The rollback undoes the delete, so row 3 still appears in both listings below.
            engine.BeginTransaction()
            engine.Exec("DELETE FROM Film WHERE Id = 3")
            engine.RollBackTransaction()

            Dim list As DCList = Nothing
            If engine.GetList("SELECT Id, Title, Price FROM Film ORDER BY Id", list) Then
                Console.WriteLine("GetList:")
                While list.MoveNext()
                    Console.WriteLine("  {0} {1} {2}", list.FieldValue("Id"), list.FieldValue("Title"), list.FieldValueNoNull("Price"))
                End While
            End If

            Using reader As IDCDataReader = engine.OpenReader("SELECT Title, Opened FROM Film ORDER BY Id")
                Console.WriteLine("OpenReader:")
                While reader.Read()
                    ' Row 3 was inserted without Opened, so its NULL date is read with
                    ' DateTime.MinValue passed as the default.
                    Console.WriteLine("  {0} opened {1:yyyy-MM-dd}", reader.GetString("Title"), reader.GetDateTime("Opened", DateTime.MinValue))
                End While
            End Using

            ' A deliberate error: the key already exists.
            If Not engine.Exec("INSERT INTO Film (Id, Title) VALUES (1, N'Up again')") Then
                ' The primary key violation raises an SqlException inside Exec, and that is why
                ' Exec returns False here rather than through a zero-row check.
                Console.WriteLine("The duplicate insert failed ({0}); the engine logged:", engine.DBErrorType)
                For Each entry As String In engine.GetLogEntryList()
                    Console.WriteLine("  " & entry)
                Next
            End If
        End Using
        Return 0
    End Function

End Module
