' Copies one document's records from a source id to a target id, both given on the command line:
' the document row, its status rows, its column index values and its notes, and it repoints the
' status history and e-mail attachments. Source rows are read with get_data into the shared
' dsdaten set and, where they are needed later, copied into ds. Target rows are built in dsdaten
' and passed to Update_Data, which either writes them through the adapter from the latest get_data
' call or appends generated T-SQL to a script file for the target id. Each get_data call replaces
' both dsdaten and dadaten, so each Update_Data must follow the get_data whose table it writes.
Imports System.Windows.Forms

Module Module1

    ''' <summary>
    ''' Holds copies of source tables that must survive later get_data calls; later lookups use
    ''' different casing, which the table collection resolves when the name is unique.
    ''' </summary>
    Private ds As New DataSet
    Private dsdaten As New DataSet
    ''' <summary>
    ''' This is the adapter from the last get_data call; Update_Data builds its insert and update
    ''' commands from this adapter's select.
    ''' </summary>
    Private dadaten As SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Reads with prod False use this connection, and reads with prod True use cstring_prod.
    ''' </summary>
    Private cstring_int As String = My.Settings.connstring_int
    Private cstring_prod As String = My.Settings.connstring_prod
    Dim dokumentid_ursprung As String
    Dim dokumentid_ziel As String
    Private errorcode As Integer = 0
    Private debug As Boolean
    Private SQL_Scripts As Boolean = True
    Sub Main()
        Dim Args() As String = System.Environment.GetCommandLineArgs()
        ' Args(0) is the program path, so the two ids are at 1 and 2; if either is missing, an
        ' exception ends the run.
        dokumentid_ursprung = Args(1)
        dokumentid_ziel = Args(2)
        Try
            debug = Args(3) = "DEBUG"
        Catch ex As Exception
            debug = True
        End Try

        Try
            SQL_Scripts = Args(4) = "SQL"
        Catch ex As Exception
            SQL_Scripts = True
        End Try
        'Objekt exist schon? dann kopieren, sonst leere Row einfügen....
        get_data("select * from dokument where dokumentid=@ursprung", "Dokument", False)
        ds.Tables.Add(dsdaten.Tables(0).Copy)
        get_data("Select * from dokument where dokumentid=@ziel", "dokument", True)
        ' A target row is created only when production has none; it gets every source column value
        ' with the id replaced, and Rows(0) requires the source document to exist.
        If dsdaten.Tables(0).Rows.Count = 0 Then
            Dim neueRow As DataRow = dsdaten.Tables(0).NewRow
            For Each dc As DataColumn In ds.Tables("Dokument").Columns
                neueRow(dc.ColumnName) = ds.Tables(0).Rows(0)(dc.ColumnName)
            Next
            neueRow("Dokumentid") = dokumentid_ziel
            dsdaten.Tables(0).Rows.Add(neueRow)
            Update_Data()
        End If
        'Dokumente kopieren und auf neue DokumentID biegen...

        'Dokument_Status
        get_data("select * from dokument_status where dokumenitid=@ursprung order by reihenfolge asc", "Dokument_Status", False)
        ds.Tables.Add(dsdaten.Tables(0).Copy)
        get_data("Select top 1 * from dokument_Status order by dokument_statusnr desc", "Dokument_Status", True)
        ' The first column of the highest row is taken as the current maximum, and the table must
        ' not be empty; for example, a maximum of 500 gives 501.
        Dim statusnr As Integer = dsdaten.Tables(0).Rows(0)(0)
        statusnr += 1
        get_data("Select * from dokument_status where dokumenitid=@ziel", "Dokument_Status", True)
        For Each zeile As DataRow In ds.Tables("Dokument_Status").Rows
            Dim neueRow As DataRow = dsdaten.Tables(0).NewRow
            For Each dc As DataColumn In ds.Tables("Dokument_status").Columns
                neueRow(dc.ColumnName) = zeile(dc.ColumnName)
            Next
            neueRow("Dokumenitid") = dokumentid_ziel
            If debug Then
                ' In debug mode each copied row keeps its number plus 10000000, so 42 becomes
                ' 10000042; the SQL_Scripts branch below overrides this.
                neueRow("dokument_statusnr") = zeile("Dokument_Statusnr") + 10000000
            End If
            If SQL_Scripts Then
                ' Numbers are handed out in reihenfolge order, so with a maximum of 500, three
                ' source rows get 501, 502 and 503.
                neueRow("dokument_statusnr") = statusnr
                statusnr += 1
            End If
            dsdaten.Tables(0).Rows.Add(neueRow)
        Next
        Update_Data()
        ' ds then holds the target-side status numbers for the history step: the in-memory rows in
        ' script mode, the stored rows reread from production in live mode, or an XML file that
        ' must exist in live debug mode.
        If SQL_Scripts Then
            ds.Tables.Remove("Dokument_Status")
            ds.Tables.Add(dsdaten.Tables(0).Copy)
        Else
            If debug = False Then
                ds.Tables.Remove("Dokument_Status")
                get_data("Select * from dokument_status where dokumenitid=@ziel order by reihenfolge asc", "Dokument_Status", True)
                ds.Tables.Add(dsdaten.Tables(0).Copy)
            Else
                Dim dsnr As New DataSet
                dsnr.ReadXml(My.Settings.temppfad & dokumentid_ziel & "_dokument_status.xml")
                ds.Tables.Remove("Dokument_status")
                ds.Tables.Add(dsnr.Tables(0).Copy)
            End If
        End If
        'Statushistory updaten....
        Dim i As Integer = -1
        ' Only history rows up to a fixed cutoff timestamp are moved, ordered so that they can be
        ' paired by position.
        get_data("select * from statushistory where erstellt_am <='2020-01-01 11:00:00' and dokumentid=@ursprung order by status, erstellt_am asc", "Statushistory", True)
        ' The k-th history row takes the number of the k-th status row in ds; rows past the end
        ' raise an exception that is swallowed, so they get the new id but keep their old status.
        For Each zeile As DataRow In dsdaten.Tables(0).Rows
            i += 1
            zeile("dokumentid") = dokumentid_ziel
            Try
                zeile("status") = ds.Tables("Dokument_status").Rows(i)("dokument_statusnr")
            Catch
            End Try
        Next
        Update_Data("Statushistory")
        'Dokumentcoldindexwert kopieren.....
        get_data("Select top 1 * from dokumentcoldindexwert order by coldindexwertnr desc", "Dokumentcoldindexwert", True)
        ' This works like the status number above: the first column of the highest row plus one,
        ' which requires at least one row.
        Dim coldindexnr As Integer = dsdaten.Tables(0).Rows(0)(0) + 1
        get_data("select * from dokumentcoldindexwert where dokumentid=@ursprung", "Dokumentcoldindexwert", False)
        ds.Tables.Add(dsdaten.Tables(0).Copy)
        ' Target rows are loaded first so that the script generator can tell existing rows from
        ' the added ones.
        get_data("select * from dokumentcoldindexwert where dokumentid=@ziel", "Dokumentcoldindexwert", True)

        For Each zeile As DataRow In ds.Tables("Dokumentcoldindexwert").Rows
            Dim neueRow As DataRow = dsdaten.Tables(0).NewRow
            For Each dc As DataColumn In ds.Tables("Dokumentcoldindexwert").Columns
                neueRow(dc.ColumnName) = zeile(dc.ColumnName)
            Next
            neueRow("coldindexwertnr") = coldindexnr
            neueRow("Dokumentid") = dokumentid_ziel
            coldindexnr += 1
            dsdaten.Tables(0).Rows.Add(neueRow)
        Next
        Update_Data()
        'Notizen kopieren
        get_data("Select top 1 * from notizen order by notiznr desc", "Notizen", True)
        Dim notiznr As Integer = dsdaten.Tables(0).Rows(0)(0) + 1
        ' Unlike the other source reads, this one goes to production, and the ds copy is
        ' relabelled to the target id.
        get_data("select * from notizen where erstellt_am <='2020-01-02 00:00:00' and dokumentid=@ursprung", "notizen", True)
        ds.Tables.Add(dsdaten.Tables(0).Copy)
        For Each zeile As DataRow In ds.Tables("notizen").Rows
            zeile("Dokumentid") = dokumentid_ziel
        Next
        ' Source notes are appended as new rows that keep their notiznr values.
        get_data("select * from notizen where erstellt_am <='2020-01-01 05:00:00' and dokumentid=@ziel", "notizen", True)
        For Each zeile As DataRow In ds.Tables("notizen").Rows
            Dim neuerow As DataRow = dsdaten.Tables(0).NewRow
            For Each dc As DataColumn In ds.Tables("notizen").Columns
                neuerow(dc.ColumnName) = zeile(dc.ColumnName)
            Next
            neuerow("Dokumentid") = dokumentid_ziel
            dsdaten.Tables(0).Rows.Add(neuerow)
        Next
        ' In script mode this becomes one update per row, which moves notes with a given notiznr
        ' from the source id to the target id.
        Update_Data("Notizen")
        'email_attachment auf neue dokumentid biegen, ACHTUNG: nur eine Kopie!!!!
        Update_Data("email_attachment")

    End Sub

    Sub get_data(sql As String, Tablename As String, prod As Boolean)
        ' The previous result is dropped here, so callers must copy anything they still need into
        ' ds first.
        dsdaten.Tables.Clear()
        If prod Then
            dadaten = New SqlClient.SqlDataAdapter(sql, cstring_prod)
        Else
            dadaten = New SqlClient.SqlDataAdapter(sql, cstring_int)

        End If
        ' Both parameters are always added, so any query may refer to either id.
        dadaten.SelectCommand.Parameters.AddWithValue("@ursprung", dokumentid_ursprung)
        dadaten.SelectCommand.Parameters.AddWithValue("@ziel", dokumentid_ziel)

        dadaten.Fill(dsdaten, Tablename)
    End Sub

    ''' <summary>
    ''' The table name matters only for script generation; the live path always writes
    ''' dsdaten.Tables(0) through dadaten.
    ''' </summary>
    Sub Update_Data(Optional tablename As String = "")
        If SQL_Scripts Then
            Generate_Script(tablename)
        Else

            ' The builder generates insert and update commands from the adapter's select; updating
            ' modified rows needs a key in that table.
            Dim cb As New SqlClient.SqlCommandBuilder(dadaten)
            dadaten.Update(dsdaten.Tables(0))
        End If

    End Sub
    Sub Generate_Script(tablename As String)
        Write_File(ScriptRecord(tablename))

    End Sub
    Sub Write_File(s As String)
        Dim append As Boolean = False
        ' There is one script file per target id; it grows with each call and also keeps the
        ' output of earlier runs for the same id.
        Dim dateiname As String = My.Settings.temppfad & dokumentid_ziel & ".sql"
        If System.IO.File.Exists(dateiname) Then
            append = True
        End If
        Dim fs As New System.IO.StreamWriter(dateiname, append)

        fs.WriteLine(s)
        fs.Flush()
        fs.Close()

    End Sub

    'Create Script von einer DataTable-Row
    Private Function ScriptRecord(tablename As String) As String
        ' Source and destination are the same table, so the existence check below compares the
        ' table against itself.
        Dim dt_source = dsdaten.Tables(0)
        Dim dt_destination = dsdaten.Tables(0)
        Dim bool_exists As Boolean = False
        Dim bool_Ident As Boolean = False
        ' The TextBox serves only to collect the script text.
        Dim statement As New TextBox

        If tablename = "Statushistory" Then
            For Each row_source As DataRow In dsdaten.Tables(0).Rows
                ' The status is written unquoted and the id quoted with doubled single quotes; the
                ' where clause also checks the source id, so only rows still on that id change.
                statement.AppendText("Update Statushistory set dokumentid='" & row_source("Dokumentid").ToString.Replace("'", "''") & "',status=" & row_source("status").ToString & " where statushistorynr=" & row_source("Statushistorynr").ToString & " and dokumentid = '" & dokumentid_ursprung.Replace("'", "''") & "'")
                statement.AppendText(Environment.NewLine)
                statement.AppendText("Go")
                statement.AppendText(Environment.NewLine)
            Next
            ' The block ends with a blank line and an extra Go.
            statement.AppendText(Environment.NewLine)
            statement.AppendText("Go")
            statement.AppendText(Environment.NewLine)

            Return statement.Text
        End If
        If tablename = "Notizen" Then
            For Each row_source As DataRow In dsdaten.Tables(0).Rows
                statement.AppendText("Update notizen set dokumentid='" & row_source("Dokumentid").ToString.Replace("'", "''") & "' where notiznr=" & row_source("Notiznr").ToString & " and dokumentid = '" & dokumentid_ursprung.Replace("'", "''") & "'")
                statement.AppendText(Environment.NewLine)
                statement.AppendText("Go")
                statement.AppendText(Environment.NewLine)
            Next
            statement.AppendText(Environment.NewLine)
            statement.AppendText("Go")
            statement.AppendText(Environment.NewLine)

            Return statement.Text
        End If

        If tablename = "email_attachment" Then

            ' This emits one statement that moves every attachment of the source document to the
            ' target, so the source keeps none.
            statement.AppendText("Update email_attachment set dokument_id='" & dokumentid_ziel.Replace("'", "''") & "' where dokument_id='" & dokumentid_ursprung.Replace("'", "''") & "'")
            statement.AppendText(Environment.NewLine)
            statement.AppendText("Go")
            statement.AppendText(Environment.NewLine)

            Return statement.Text
        End If

        For Each dc As DataColumn In dt_source.Columns
            If dc.AutoIncrement = True Then
                bool_Ident = True
            End If

        Next

        ' These two tables get their identity numbers assigned in Main, so explicit inserts are
        ' forced for them even without AutoIncrement columns.
        If dsdaten.Tables(0).TableName = "Dokument_Status" Or dsdaten.Tables(0).TableName = "Dokumentcoldindexwert" Then bool_Ident = True
        If bool_Ident Then
            ' IDENTITY_INSERT lets the preassigned numbers go into the identity column.
            statement.AppendText("SET IDENTITY_INSERT [dbo].[" & dt_source.TableName & "] ON")
            statement.AppendText(Environment.NewLine)
            statement.AppendText("Go")
            statement.AppendText(Environment.NewLine)
        End If
        ' An insert is emitted only for a row whose first column matches no unchanged row, which
        ' in practice means added rows only.
        For Each row_source As DataRow In dt_source.Rows
            bool_exists = False
            For Each row_destination As DataRow In dt_destination.Rows
                Dim s As String = row_source(0).ToString
                Dim d As String = row_destination(0).ToString

                ' Rows that production already holds were filled unchanged; only they count as existing.
                If s = d And row_destination.RowState = DataRowState.Unchanged Then bool_exists = True
            Next
            If bool_exists = False Then
                Dim update As String = "insert [dbo].[" & dt_source.TableName & "] ("

                For Each column As DataColumn In dt_source.Columns
                    update &= "[" & column.ColumnName & "], "
                Next
                update = update.TrimEnd(","c, " "c) & ") values ("

                For Each column As DataColumn In dt_source.Columns
                    ' DBNull becomes NULL, and any value that converts to an empty string becomes
                    ' N'' before the type checks run.
                    If row_source(column.ColumnName) Is DBNull.Value Then update &= "NULL, " : Continue For
                    If row_source(column.ColumnName).ToString = "" Then update &= "N'', " : Continue For

                    Dim datatype As Type = column.DataType

                    If datatype.Name = "Int32" Then update &= row_source(column.ColumnName).ToString & ", "
                    If datatype.Name = "Int64" Then update &= row_source(column.ColumnName).ToString & ", "
                    ' Invariant formatting keeps a dot as the decimal mark, so a value that shows
                    ' as 1,5 in German culture is written as 1.5.
                    If datatype.Name = "Int16" Or datatype.Name = "Byte" Or datatype.Name = "Decimal" Or datatype.Name = "Double" Or datatype.Name = "Single" Then update &= Convert.ToString(row_source(column.ColumnName), Globalization.CultureInfo.InvariantCulture) & ", "
                    If datatype.Name = "Guid" Then update &= "N'" & row_source(column.ColumnName).ToString & "', "
                    If datatype.Name = "String" Then
                        Dim temp As String = row_source(column.ColumnName).ToString
                        temp = temp.Replace("'", "''")
                        update &= "N'" & temp & "', "
                    End If
                    If datatype.Name = "Boolean" Then
                        ' Booleans become 1 or 0.
                        If row_source(column.ColumnName).ToString = "True" Then update &= "1, " : Continue For
                        update &= "0, " : Continue For

                    End If
                    If datatype.Name = "DateTime" Then
                        Dim datum As Date = row_source(column.ColumnName)
                        ' The sortable pattern yyyy-MM-ddTHH:mm:ss is culture-independent but
                        ' drops fractions of a second.
                        update &= "cast(N'" & datum.ToString("s") & "' as Datetime), "
                    End If

                Next
                ' The trailing separator after the last column and value is trimmed, so "[a], [b], "
                ' becomes "[a], [b]) values (" and "1, 2, " becomes "1, 2) "; quoted values stay as they are.
                update = update.TrimEnd(","c, " "c) & ") "
                statement.AppendText(update)
                statement.AppendText(Environment.NewLine)
                statement.AppendText("Go")
                statement.AppendText(Environment.NewLine)

            End If
        Next
        If bool_Ident Then
            ' The setting is switched off again because SQL Server allows it on only one table per
            ' session.
            statement.AppendText("SET IDENTITY_INSERT [dbo].[" & dt_source.TableName & "] OFF")
            statement.AppendText(Environment.NewLine)
            statement.AppendText("Go")
            statement.AppendText(Environment.NewLine)
        End If
        Return statement.Text
    End Function

End Module
