' The program's jobs as a user runs them: a fresh folder with int.db and prod.db, the SQL Server stand-in
' serving it, and korrboersenabrechnung.exe under xvfb-run and mono in that folder (temppfad is empty).
Public Class KorrTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own temporary folder with
    ''' freshly filled int.db and prod.db.
    ''' </summary>
    Private ReadOnly ordner As String = Directory.CreateTempSubdirectory().FullName

    ''' <summary>
    ''' DOC1 has a title with a quote, an empty kunde and a null bemerkung. Its two statuses have
    ''' reihenfolge opposite to their numbers, and the expected results order the copies by
    ''' reihenfolge.
    ''' </summary>
    Private Const IntDaten As String = "insert into dokument values ('DOC1', 'O''Neil', '', null, 42, 1, '2019-12-31 23:59:58');
insert into dokument_status values (1, 'DOC1', 2, 'b'), (2, 'DOC1', 1, 'a');
insert into dokumentcoldindexwert values (1, 'DOC1', 'x'), (2, 'DOC1', 'y');"

    ' More history rows than statuses, and history and notes on both sides of the program's date limits.
    Private Const ProdDaten As String = "insert into dokument_status values (4711, 'OTHER', 1, 'z');
insert into statushistory values (10, 'DOC1', 5, '2019-01-01 00:00:00'), (11, 'DOC1', 5, '2019-02-01 00:00:00'),
 (12, 'DOC1', 7, '2019-03-01 00:00:00'), (13, 'DOC1', 1, '2020-06-01 00:00:00');
insert into dokumentcoldindexwert values (900, 'OTHER', 'q');
insert into notizen values (50, 'DOC1', 'n1', '2020-01-01 12:00:00'), (51, 'DOC1', 'n2', '2020-03-01 00:00:00');"

    Sub New()
        Dim schema = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
        Abfrage("int", schema & IntDaten)
        Abfrage("prod", schema & ProdDaten)
    End Sub

    Private Sub Korr(ParamArray args As String())
        ' A fresh server process serves each program run. It is killed in Finally so that port
        ' 1433 is free for the next run, even when the assert fails.
        Dim server = Process.Start("dotnet", {Path.Combine(AppContext.BaseDirectory, "SqlServer.dll"), ordner})
        Try
            ' Polls every 100 ms until the server accepts a connection, with no upper limit on the
            ' wait.
            Do
                Try
                    Call New TcpClient("127.0.0.1", 1433).Dispose()
                    Exit Do
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Loop
            Dim exe = Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Debug/net48/korrboersenabrechnung.exe")
            ' xvfb-run -a supplies a virtual display on a free server number, and mono runs the
            ' .NET Framework build. The tests look for DOC2.sql and the XML file in this working
            ' directory.
            Dim p = Process.Start(New ProcessStartInfo("xvfb-run", {"-a", "mono", exe}.Concat(args)) With {.WorkingDirectory = ordner, .RedirectStandardError = True})
            ' Standard error is read to its end before WaitForExit so that a full pipe cannot
            ' block the program. Its text becomes the assert's message.
            Dim fehler = p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, fehler)
        Finally
            server.Kill()
            server.WaitForExit()
        End Try
    End Sub

    ' Runs SQL on one of the folder's databases; the rows come back as lines "a|b".
    Private Function Abfrage(db As String, sql As String) As String
        Using c As New SqliteConnection("Data Source=" & Path.Combine(ordner, db & ".db"))
            c.Open()
            Dim cmd = c.CreateCommand()
            cmd.CommandText = sql
            Dim zeilen As New List(Of String)
            Using rd = cmd.ExecuteReader()
                Do While rd.Read()
                    ' A database null becomes an empty field here, so the asserts use quote()
                    ' where null and empty text must be told apart.
                    zeilen.Add(String.Join("|", Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetValue(i))))
                Loop
            End Using
            Return String.Join(vbLf, zeilen)
        End Using
    End Function

    <Fact>
    Sub ScriptModeWritesTheScriptAndAppendsOnTheNextRun()
        ' betrag exists in neither schema, with 1.5 on one int row and null on the other. The
        ' expected insert shows that the program picks the column up and writes both values.
        Abfrage("prod", "alter table dokumentcoldindexwert add column betrag float")
        Abfrage("int", "alter table dokumentcoldindexwert add column betrag float; update dokumentcoldindexwert set betrag = 1.5 where coldindexwertnr = 1")
        Korr("DOC1", "DOC2")
        Dim skript = File.ReadAllText(Path.Combine(ordner, "DOC2.sql"))
        ' Lines are trimmed, and blank lines and Go separators are dropped. New numbers continue
        ' production's highest, so 4711 gives 4712 and 4713, and 900 gives 901 and 902.
        Assert.Equal({
            "insert [dbo].[dokument] ([dokumentid], [titel], [kunde], [bemerkung], [seiten], [gebucht], [erstellt_am]) values (N'DOC2', N'O''Neil', N'', NULL, 42, 1, cast(N'2019-12-31T23:59:58' as Datetime))",
            "SET IDENTITY_INSERT [dbo].[Dokument_Status] ON",
            "insert [dbo].[Dokument_Status] ([dokument_statusnr], [dokumenitid], [reihenfolge], [bezeichnung]) values (4712, N'DOC2', 1, N'a')",
            "insert [dbo].[Dokument_Status] ([dokument_statusnr], [dokumenitid], [reihenfolge], [bezeichnung]) values (4713, N'DOC2', 2, N'b')",
            "SET IDENTITY_INSERT [dbo].[Dokument_Status] OFF",
            "Update Statushistory set dokumentid='DOC2',status=4712 where statushistorynr=10 and dokumentid = 'DOC1'",
            "Update Statushistory set dokumentid='DOC2',status=4713 where statushistorynr=11 and dokumentid = 'DOC1'",
            "Update Statushistory set dokumentid='DOC2',status=7 where statushistorynr=12 and dokumentid = 'DOC1'",
            "SET IDENTITY_INSERT [dbo].[Dokumentcoldindexwert] ON",
            "insert [dbo].[Dokumentcoldindexwert] ([coldindexwertnr], [dokumentid], [wert], [betrag]) values (901, N'DOC2', N'x', 1.5)",
            "insert [dbo].[Dokumentcoldindexwert] ([coldindexwertnr], [dokumentid], [wert], [betrag]) values (902, N'DOC2', N'y', NULL)",
            "SET IDENTITY_INSERT [dbo].[Dokumentcoldindexwert] OFF",
            "Update notizen set dokumentid='DOC2' where notiznr=50 and dokumentid = 'DOC1'",
            "Update email_attachment set dokument_id='DOC2' where dokument_id='DOC1'"},
            skript.Split(vbLf).Select(Function(z) z.Trim()).Where(Function(z) z <> "" And z <> "Go"))
        ' A second run with the same arguments appends to DOC2.sql, so the file then holds the
        ' first script twice.
        Korr("DOC1", "DOC2")
        Assert.Equal(skript & skript, File.ReadAllText(Path.Combine(ordner, "DOC2.sql")))
    End Sub

    <Fact>
    Sub ScriptModeInsertsNoDocumentThatProductionHolds()
        ' Here DOC2 is already in production and SQL SQL is passed. The script then leaves out the
        ' dokument insert but still copies the statuses.
        Abfrage("prod", "insert into dokument (dokumentid) values ('DOC2')")
        Korr("DOC1", "DOC2", "SQL", "SQL")
        Dim skript = File.ReadAllText(Path.Combine(ordner, "DOC2.sql"))
        Assert.DoesNotContain("insert [dbo].[dokument] ", skript)
        Assert.Contains("values (4712, N'DOC2', 1, N'a')", skript)
    End Sub

    <Fact>
    Sub DirectModeChangesProduction()
        ' With X Y as third and fourth arguments, no script is written and production is changed
        ' directly.
        Korr("DOC1", "DOC2", "X", "Y")
        Assert.False(File.Exists(Path.Combine(ordner, "DOC2.sql")))
        Assert.Equal("'O''Neil'|''|NULL|42|1|2019-12-31 23:59:58", Abfrage("prod", "select quote(titel), quote(kunde), quote(bemerkung), seiten, gebucht, erstellt_am from dokument where dokumentid = 'DOC2'"))
        Assert.Equal("4712|a" & vbLf & "4713|b", Abfrage("prod", "select dokument_statusnr, bezeichnung from dokument_status where dokumenitid = 'DOC2'"))
        ' Rows 10 and 11 take the new status numbers in order, 12 moves to DOC2 keeping status 7,
        ' and 13 stays with DOC1. Of the notes, only 50 moves.
        Assert.Equal("10|DOC2|4712" & vbLf & "11|DOC2|4713" & vbLf & "12|DOC2|7" & vbLf & "13|DOC1|1", Abfrage("prod", "select statushistorynr, dokumentid, status from statushistory"))
        Assert.Equal("901|x" & vbLf & "902|y", Abfrage("prod", "select coldindexwertnr, wert from dokumentcoldindexwert where dokumentid = 'DOC2'"))
        Assert.Equal("n1", Abfrage("prod", "select notiz from notizen where dokumentid = 'DOC2'"))
    End Sub

    <Fact>
    Sub DirectDebugModeMapsTheHistoryOntoTheNumbersInTheXmlFile()
        File.WriteAllText(Path.Combine(ordner, "DOC2_dokument_status.xml"), "<NewDataSet><Dokument_Status><dokument_statusnr>9001</dokument_statusnr></Dokument_Status>" &
                          "<Dokument_Status><dokument_statusnr>9002</dokument_statusnr></Dokument_Status></NewDataSet>")
        ' In DEBUG mode the history takes 9001 and 9002 from the XML file instead of the new
        ' numbers. The copied statuses still get 4712 and 4713.
        Korr("DOC1", "DOC2", "DEBUG", "Y")
        Assert.Equal("4712|a" & vbLf & "4713|b", Abfrage("prod", "select dokument_statusnr, bezeichnung from dokument_status where dokumenitid = 'DOC2'"))
        Assert.Equal("10|DOC2|9001" & vbLf & "11|DOC2|9002" & vbLf & "12|DOC2|7" & vbLf & "13|DOC1|1", Abfrage("prod", "select statushistorynr, dokumentid, status from statushistory"))
    End Sub
End Class
