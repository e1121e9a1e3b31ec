' Stand-in for SQL Server's engine, behind the TDS listener (Tds.vb). Each database is a folder
' under the data folder holding database.xml: its files (logical name, type, physical name) and
' its tables with their columns and rows. It parses and runs this T-SQL:
'   SELECT (* | columns | SERVERPROPERTY('...')) [FROM table [WHERE col op value AND ...]],
'     also over sys.databases, [db].sys.database_files and INFORMATION_SCHEMA.COLUMNS
'   INSERT, UPDATE, DELETE; USE; CREATE/DROP DATABASE; CREATE/DROP TABLE; ALTER TABLE ADD
'   ALTER DATABASE SET ... | MODIFY NAME = | MODIFY FILE (NAME =, NEWNAME =)
'   BACKUP DATABASE TO DISK =; RESTORE DATABASE FROM DISK = WITH MOVE .. TO .., REPLACE
' An unknown statement, a missing database or table, or a name already taken is an error with
' SQL Server's number and text.
Imports System.IO
Imports System.Text
Imports System.Xml.Linq

Namespace WelveTias.SqlServer

    Public Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer

        Public Sub New(number As Integer, message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Public Class Column
        Public Name As String
        ''' <summary>bit, int, bigint or nvarchar (every other type is kept as text).</summary>
        Public Type As String
    End Class

    Public Class ResultSet
        Public ReadOnly Columns As New List(Of Column)
        Public ReadOnly Rows As New List(Of Object())
    End Class

    Public Class Session
        Public LoginDatabase As String = "master"
        Public Database As String = "master"
    End Class

    Public Class Engine
        Private ReadOnly DataFolder As String
        Private Shared ReadOnly Gate As New Object()
        Private Shared ReadOnly StatementStarts As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "USE", "CREATE", "DROP", "ALTER", "BACKUP", "RESTORE", "SET", "PRINT"}

        Public Sub New(dataFolder As String)
            Me.DataFolder = Path.GetFullPath(dataFolder)
            Directory.CreateDirectory(BackupFolder)
        End Sub

        Private ReadOnly Property BackupFolder As String
            Get
                Return Path.Combine(DataFolder, "backup")
            End Get
        End Property

        ''' <summary>
        ''' Runs a batch: each statement's outcome in order (ResultSet, row count, -1 for none, or
        ''' an informational String); the first error ends the batch and is the last item.
        ''' </summary>
        Public Function Execute(sql As String, session As Session, parameters As Dictionary(Of String, Object)) As List(Of Object)
            Dim results As New List(Of Object)
            SyncLock Gate
                Try
                    Dim p As New Parser(sql, parameters)
                    While Not p.AtEnd
                        If p.TrySymbol(";") Then Continue While
                        Statement(p, session, results)
                    End While
                Catch ex As SqlError
                    results.Add(ex)
                End Try
            End SyncLock
            Return results
        End Function

        Private Sub Statement(p As Parser, session As Session, results As List(Of Object))
            Dim word = p.Keyword()
            Select Case word
                Case "SELECT" : results.Add(SelectStatement(p, session))
                Case "INSERT" : results.Add(Insert(p, session))
                Case "UPDATE" : results.Add(Update(p, session))
                Case "DELETE" : results.Add(Delete(p, session))
                Case "USE"
                    ' USE master gives error 911 unless a folder named master holds database.xml,
                    ' which CREATE DATABASE never makes; SQL Server always accepts it.
                    session.Database = Folder(p.Name()).Name
                    results.Add(-1L)
                Case "CREATE"
                    If p.TryKeyword("DATABASE") Then
                        CreateDatabase(p.Name())
                        ' CREATE DATABASE options such as ON (FILENAME = ...) are skipped. The
                        ' recorded files always sit in the data folder as name.mdf and
                        ' name_log.ldf, whereas SQL Server uses the paths given.
                        SkipRest(p)
                    Else
                        p.ExpectKeyword("TABLE")
                        CreateTable(p, session)
                    End If
                    results.Add(-1L)
                Case "DROP"
                    If p.TryKeyword("DATABASE") Then
                        Dim f = Folder(p.Name())
                        f.Delete(True)
                    Else
                        p.ExpectKeyword("TABLE")
                        Dim t = FindTable(p.QualifiedName(), session, True)
                        Dim db = t.Document
                        t.Element.Remove()
                        Save(t.DatabaseFolder, db)
                    End If
                    results.Add(-1L)
                Case "ALTER"
                    If p.TryKeyword("TABLE") Then
                        AlterTable(p, session)
                    Else
                        p.ExpectKeyword("DATABASE")
                        AlterDatabase(p)
                    End If
                    results.Add(-1L)
                Case "BACKUP"
                    Backup(p, results)
                Case "RESTORE"
                    Restore(p, results)
                Case "SET"
                    ' SET options are skipped unread, where SQL Server applies them to the
                    ' session.
                    SkipRest(p)
                    results.Add(-1L)
                ' Anything else, such as PRINT, BEGIN TRANSACTION, DECLARE, IF or EXEC, gives
                ' error 102 here, where SQL Server runs it.
                Case Else
                    Throw New SqlError(102, "Incorrect syntax near '" & word & "'.")
            End Select
        End Sub

        ''' <summary>Skips options up to the end of the statement.</summary>
        Private Shared Sub SkipRest(p As Parser)
            While Not p.AtEnd AndAlso Not p.PeekSymbol(";") AndAlso Not StatementStarts.Contains(p.PeekWord(), StringComparer.OrdinalIgnoreCase)
                p.Skip()
            End While
        End Sub

#Region "Databases"

        Private Function FindFolder(name As String) As DirectoryInfo
            Return New DirectoryInfo(DataFolder).GetDirectories().FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(Path.Combine(d.FullName, "database.xml")))
        End Function

        Private Function Folder(name As String) As DirectoryInfo
            Dim f = FindFolder(name)
            If f Is Nothing Then Throw New SqlError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            Return f
        End Function

        Private Shared Function Load(folder As DirectoryInfo) As XDocument
            Return XDocument.Load(Path.Combine(folder.FullName, "database.xml"))
        End Function

        Private Shared Sub Save(folder As DirectoryInfo, doc As XDocument)
            doc.Save(Path.Combine(folder.FullName, "database.xml"))
        End Sub

        Private Sub CreateDatabase(name As String)
            If FindFolder(name) IsNot Nothing Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
            If name.Equals("master", StringComparison.OrdinalIgnoreCase) Then Throw New SqlError(1801, "Database 'master' already exists. Choose a different database name.")
            Dim f = Directory.CreateDirectory(Path.Combine(DataFolder, name))
            Save(f, New XDocument(New XElement("database",
                New XElement("file", New XAttribute("name", name), New XAttribute("type", "ROWS"), New XAttribute("physical", Path.Combine(DataFolder, name & ".mdf"))),
                New XElement("file", New XAttribute("name", name & "_log"), New XAttribute("type", "LOG"), New XAttribute("physical", Path.Combine(DataFolder, name & "_log.ldf"))))))
        End Sub

        Private Sub AlterDatabase(p As Parser)
            Dim name = p.Name()
            Dim f = Folder(name)
            If p.TryKeyword("MODIFY") Then
                If p.TryKeyword("NAME") Then
                    p.ExpectSymbol("=")
                    Dim newName = p.Name()
                    If FindFolder(newName) IsNot Nothing AndAlso Not newName.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                        Throw New SqlError(5030, "The database could not be exclusively locked to perform the operation. Database '" & newName & "' already exists.")
                    End If
                    Dim target = Path.Combine(DataFolder, newName)
                    If String.Equals(f.FullName, target, StringComparison.OrdinalIgnoreCase) Then
                        f.MoveTo(target & ".renaming")
                    End If
                    f.MoveTo(target)
                    Return
                End If
                p.ExpectKeyword("FILE")
                p.ExpectSymbol("(")
                Dim settings = Options(p)
                If Not settings.ContainsKey("NAME") Then Throw New SqlError(102, "Incorrect syntax near 'FILE'.")
                Dim doc = Load(f)
                Dim file = doc.Root.Elements("file").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("name")), CStr(settings("NAME")), StringComparison.OrdinalIgnoreCase))
                If file Is Nothing Then Throw New SqlError(5041, "MODIFY FILE failed. File '" & CStr(settings("NAME")) & "' does not exist.")
                If settings.ContainsKey("NEWNAME") Then file.SetAttributeValue("name", settings("NEWNAME"))
                If settings.ContainsKey("FILENAME") Then file.SetAttributeValue("physical", settings("FILENAME"))
                Save(f, doc)
                Return
            End If
            p.ExpectKeyword("SET")
            ' ALTER DATABASE ... SET is skipped, so SINGLE_USER, ROLLBACK IMMEDIATE and the other
            ' options change nothing here, unlike SQL Server.
            SkipRest(p)
        End Sub

        ''' <summary>NAME = value, ... ) of MODIFY FILE.</summary>
        Private Shared Function Options(p As Parser) As Dictionary(Of String, Object)
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Do
                Dim key = p.Keyword()
                p.ExpectSymbol("=")
                d(key) = If(p.PeekIsName(), p.Name(), p.Value())
            Loop While p.TrySymbol(",")
            p.ExpectSymbol(")")
            Return d
        End Function

        Private Function ResolveBackupPath(file As String) As String
            Return If(Path.IsPathRooted(file), file, Path.Combine(BackupFolder, file))
        End Function

        Private Sub Backup(p As Parser, results As List(Of Object))
            p.ExpectKeyword("DATABASE")
            Dim f = Folder(p.Name())
            p.ExpectKeyword("TO")
            p.ExpectKeyword("DISK")
            p.ExpectSymbol("=")
            Dim target = ResolveBackupPath(CStr(p.Value()))
            ' DIFFERENTIAL, NAME, DESCRIPTION and the other options are skipped, so every backup
            ' is a full copy of database.xml.
            SkipRest(p)
            Dim doc = Load(f)
            ' Only these two progress messages are given, whatever STATS asks. The target file is
            ' overwritten, where SQL Server by default appends a backup set to the media.
            results.Add("50 percent processed.")
            doc.Save(target)
            results.Add("100 percent processed.")
            results.Add(CLng(doc.Descendants("row").Count()))
        End Sub

        Private Sub Restore(p As Parser, results As List(Of Object))
            p.ExpectKeyword("DATABASE")
            Dim name = p.Name()
            p.ExpectKeyword("FROM")
            p.ExpectKeyword("DISK")
            p.ExpectSymbol("=")
            Dim source = ResolveBackupPath(CStr(p.Value()))
            If Not File.Exists(source) Then Throw New SqlError(3201, "Cannot open backup device '" & source & "'. Operating system error 2(The system cannot find the file specified.).")
            Dim doc = XDocument.Load(source)
            Dim replace = False
            If p.TryKeyword("WITH") Then
                Do
                    If p.TryKeyword("MOVE") Then
                        Dim logical = CStr(p.Value())
                        p.ExpectKeyword("TO")
                        Dim physical = CStr(p.Value())
                        Dim file = doc.Root.Elements("file").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("name")), logical, StringComparison.OrdinalIgnoreCase))
                        If file Is Nothing Then Throw New SqlError(3234, "Logical file '" & logical & "' is not part of database '" & name & "'. Use RESTORE FILELISTONLY to list the logical file names.")
                        file.SetAttributeValue("physical", physical)
                    ElseIf p.TryKeyword("REPLACE") Then
                        replace = True
                    Else
                        ' Options other than MOVE and REPLACE, NORECOVERY among them, are read and
                        ' dropped. The restored database is therefore always usable at once, where
                        ' SQL Server leaves it restoring under NORECOVERY.
                        Dim word = p.Keyword()
                        If p.TrySymbol("=") Then p.Value()
                    End If
                Loop While p.TrySymbol(",")
            End If
            Dim existing = FindFolder(name)
            If existing IsNot Nothing Then
                If Not replace Then Throw New SqlError(1801, "Database '" & name & "' already exists. Choose a different database name.")
                existing.Delete(True)
            End If
            results.Add("50 percent processed.")
            Save(Directory.CreateDirectory(Path.Combine(DataFolder, name)), doc)
            results.Add("100 percent processed.")
            results.Add(CLng(doc.Descendants("row").Count()))
        End Sub

#End Region

#Region "Tables"

        Private Class TableRef
            Public DatabaseFolder As DirectoryInfo
            Public Document As XDocument
            Public Element As XElement
            Public Name As String

            Public ReadOnly Property Columns As List(Of Column)
                Get
                    Return Element.Elements("column").Select(Function(c) New Column With {.Name = CStr(c.Attribute("name")), .Type = CStr(c.Attribute("type"))}).ToList()
                End Get
            End Property
        End Class

        ''' <summary>[db].[schema].[table], [schema].[table] or [table] in the session's database.</summary>
        Private Function FindTable(parts As List(Of String), session As Session, mustExist As Boolean) As TableRef
            Dim table = parts(parts.Count - 1)
            Dim schema = If(parts.Count >= 2 AndAlso parts(parts.Count - 2) <> "", parts(parts.Count - 2), "dbo")
            Dim dbName = If(parts.Count >= 3, parts(parts.Count - 3), session.Database)
            Dim f = FindFolder(dbName)
            Dim t As New TableRef With {.DatabaseFolder = f, .Name = table}
            If f IsNot Nothing Then
                t.Document = Load(f)
                t.Element = t.Document.Root.Elements("table").FirstOrDefault(Function(e) String.Equals(CStr(e.Attribute("name")), table, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(CStr(e.Attribute("schema")), schema, StringComparison.OrdinalIgnoreCase))
            End If
            If mustExist AndAlso t.Element Is Nothing Then Throw New SqlError(208, "Invalid object name '" & String.Join(".", parts) & "'.")
            If f Is Nothing Then Throw New SqlError(911, "Database '" & dbName & "' does not exist. Make sure that the name is entered correctly.")
            t.Element = If(t.Element, New XElement("table", New XAttribute("schema", schema), New XAttribute("name", table)))
            Return t
        End Function

        Private Sub CreateTable(p As Parser, session As Session)
            Dim parts = p.QualifiedName()
            Dim t = FindTable(parts, session, False)
            If t.Element.Parent IsNot Nothing Then Throw New SqlError(2714, "There is already an object named '" & t.Name & "' in the database.")
            p.ExpectSymbol("(")
            ColumnDefinitions(p, t.Element, True)
            t.Document.Root.Add(t.Element)
            Save(t.DatabaseFolder, t.Document)
        End Sub

        Private Sub AlterTable(p As Parser, session As Session)
            Dim t = FindTable(p.QualifiedName(), session, True)
            p.ExpectKeyword("ADD")
            ColumnDefinitions(p, t.Element, False)
            Save(t.DatabaseFolder, t.Document)
        End Sub

        ''' <summary>
        ''' Column definitions up to the closing parenthesis (CREATE TABLE) or the end of the statement
        ''' (ALTER TABLE ADD). Rows that exist get the column's default, or NULL.
        ''' </summary>
        Private Shared Sub ColumnDefinitions(p As Parser, table As XElement, parenthesized As Boolean)
            Do
                Dim first = p.PeekWord()
                If {"CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"}.Contains(first, StringComparer.OrdinalIgnoreCase) AndAlso Not p.PeekIsBracketed() Then
                    ' Table constraints are skipped, so PRIMARY KEY, UNIQUE, FOREIGN KEY and CHECK
                    ' are never enforced here, unlike SQL Server.
                    SkipDefinition(p, Nothing)
                    Continue Do
                End If
                Dim name = p.Name()
                If table.Elements("column").Any(Function(c) String.Equals(CStr(c.Attribute("name")), name, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New SqlError(2705, "Column names in each table must be unique. Column name '" & name & "' in table '" & CStr(table.Attribute("name")) & "' is specified more than once.")
                End If
                Dim typeName = p.Name().ToLowerInvariant()
                ' INFORMATION_SCHEMA.COLUMNS therefore reports int or nvarchar, where SQL Server
                ' reports the declared smallint, tinyint, date or decimal.
                Dim type = If(typeName = "bit", "bit", If(typeName = "int" OrElse typeName = "smallint" OrElse typeName = "tinyint", "int", If(typeName = "bigint", "bigint", "nvarchar")))
                Dim columnDefault As Object = Nothing
                ' Only DEFAULT is read from the rest of a column definition; NOT NULL, IDENTITY
                ' and column constraints are skipped and never enforced. The default is not stored
                ' with the column, so a later INSERT that leaves the column out gets NULL, where
                ' SQL Server applies the default.
                SkipDefinition(p, Sub() If p.TryKeyword("DEFAULT") Then columnDefault = DefaultValue(p))
                table.Add(New XElement("column", New XAttribute("name", name), New XAttribute("type", type)))
                For Each row In table.Elements("row")
                    ' Existing rows always take the default here, while SQL Server fills them with
                    ' NULL when a nullable column is added without WITH VALUES.
                    row.Add(Engine.Cell(columnDefault))
                Next
            Loop While p.TrySymbol(",")
            If parenthesized Then p.ExpectSymbol(")")
        End Sub

        Private Shared Function DefaultValue(p As Parser) As Object
            Dim depth = 0
            While p.TrySymbol("(")
                depth += 1
            End While
            ' A default must be a literal, NULL or a parameter. A function such as GETDATE() gives
            ' error 102 here, where SQL Server accepts it.
            Dim v = p.Value()
            For i = 1 To depth
                p.ExpectSymbol(")")
            Next
            Return v
        End Function

        ''' <summary>Skips to the next comma or closing parenthesis at this level.</summary>
        Private Shared Sub SkipDefinition(p As Parser, onToken As Action)
            Dim depth = 0
            While Not p.AtEnd
                If depth = 0 AndAlso (p.PeekSymbol(",") OrElse p.PeekSymbol(")") OrElse p.PeekSymbol(";")) Then Return
                If depth = 0 AndAlso onToken IsNot Nothing Then
                    Dim before = p.Position
                    onToken()
                    If p.Position <> before Then Continue While
                End If
                If p.TrySymbol("(") Then
                    depth += 1
                ElseIf p.TrySymbol(")") Then
                    depth -= 1
                Else
                    p.Skip()
                End If
            End While
        End Sub

        Friend Shared Function Cell(value As Object) As XElement
            If value Is Nothing Then Return New XElement("v", New XAttribute("null", "1"))
            If TypeOf value Is Boolean Then value = If(CBool(value), 1, 0)
            Return New XElement("v", value.ToString())
        End Function

        Private Shared Function Typed(cell As XElement, type As String) As Object
            If cell.Attribute("null") IsNot Nothing Then Return Nothing
            Select Case type
                Case "bit" : Return cell.Value = "1" OrElse cell.Value.Equals("true", StringComparison.OrdinalIgnoreCase)
                Case "int" : Return CInt(Decimal.Parse(cell.Value, Globalization.CultureInfo.InvariantCulture))
                Case "bigint" : Return CLng(Decimal.Parse(cell.Value, Globalization.CultureInfo.InvariantCulture))
                Case Else : Return cell.Value
            End Select
        End Function

        Private Shared Function ColumnIndex(columns As List(Of Column), name As String, table As String) As Integer
            Dim i = columns.FindIndex(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New SqlError(207, "Invalid column name '" & name & "'.")
            Return i
        End Function

        Private Function Insert(p As Parser, session As Session) As Object
            p.TryKeyword("INTO")
            Dim t = FindTable(p.QualifiedName(), session, True)
            Dim columns = t.Columns
            Dim targets As List(Of Integer) = Enumerable.Range(0, columns.Count).ToList()
            If p.TrySymbol("(") Then
                targets = New List(Of Integer)
                Do
                    targets.Add(ColumnIndex(columns, p.Name(), t.Name))
                Loop While p.TrySymbol(",")
                p.ExpectSymbol(")")
            End If
            p.ExpectKeyword("VALUES")
            Dim count = 0L
            Do
                p.ExpectSymbol("(")
                Dim values(columns.Count - 1) As Object
                For i = 0 To targets.Count - 1
                    If i > 0 Then p.ExpectSymbol(",")
                    values(targets(i)) = p.Value()
                Next
                p.ExpectSymbol(")")
                t.Element.Add(New XElement("row", values.Select(Function(v) Cell(v))))
                count += 1
            Loop While p.TrySymbol(",")
            Save(t.DatabaseFolder, t.Document)
            Return count
        End Function

        Private Function Update(p As Parser, session As Session) As Object
            Dim t = FindTable(p.QualifiedName(), session, True)
            Dim columns = t.Columns
            p.ExpectKeyword("SET")
            Dim sets As New List(Of KeyValuePair(Of Integer, Object))
            Do
                Dim i = ColumnIndex(columns, p.Name(), t.Name)
                p.ExpectSymbol("=")
                ' Only a literal, NULL or a parameter can be assigned, so SET n = n + 1 gives
                ' error 102, which SQL Server accepts.
                sets.Add(New KeyValuePair(Of Integer, Object)(i, p.Value()))
            Loop While p.TrySymbol(",")
            Dim rows = Where(p, t, columns)
            For Each row In rows
                Dim cells = row.Elements("v").ToList()
                For Each s In sets
                    cells(s.Key).ReplaceWith(Cell(s.Value))
                Next
            Next
            Save(t.DatabaseFolder, t.Document)
            Return CLng(rows.Count)
        End Function

        Private Function Delete(p As Parser, session As Session) As Object
            p.TryKeyword("FROM")
            Dim t = FindTable(p.QualifiedName(), session, True)
            Dim rows = Where(p, t, t.Columns)
            For Each row In rows
                row.Remove()
            Next
            Save(t.DatabaseFolder, t.Document)
            Return CLng(rows.Count)
        End Function

        ''' <summary>The rows that [WHERE col op value AND ...] keeps; values compare without regard to case.</summary>
        Private Shared Function Where(p As Parser, t As TableRef, columns As List(Of Column)) As List(Of XElement)
            Dim rows = t.Element.Elements("row").ToList()
            If Not p.TryKeyword("WHERE") Then Return rows
            ' Only col op value terms joined by AND are read. OR, IS NULL, LIKE and parentheses
            ' give error 102 here, unlike SQL Server.
            Do
                Dim i = ColumnIndex(columns, p.Name(), t.Name)
                Dim op = p.Operator()
                Dim value = p.Value()
                Dim type = columns(i).Type
                rows = rows.Where(Function(r) Compare(Typed(r.Elements("v")(i), type), op, value)).ToList()
            Loop While p.TryKeyword("AND")
            Return rows
        End Function

        Private Shared Function Compare(left As Object, op As String, right As Object) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            Dim c As Integer
            If TypeOf left Is String Then
                ' Strings compare ordinally without regard to case, so trailing spaces count here
                ' ('a ' differs from 'a'), while SQL Server ignores them. SQL Server's collation
                ' order can also differ from ordinal order.
                c = String.Compare(CStr(left), right.ToString(), StringComparison.OrdinalIgnoreCase)
            Else
                c = Convert.ToDecimal(left).CompareTo(Convert.ToDecimal(right))
            End If
            Select Case op
                Case "=" : Return c = 0
                Case "<>", "!=" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function

        Private Function SelectStatement(p As Parser, session As Session) As ResultSet
            Dim items As New List(Of Object)
            Do
                If p.TrySymbol("*") Then
                    items.Add("*")
                ElseIf p.TryKeyword("SERVERPROPERTY") Then
                    p.ExpectSymbol("(")
                    Dim prop = CStr(p.Value())
                    p.ExpectSymbol(")")
                    items.Add(New KeyValuePair(Of String, Object)("", ServerProperty(prop)))
                Else
                    items.Add(p.Name())
                End If
            Loop While p.TrySymbol(",")
            Dim rs As New ResultSet()
            ' Without FROM, only SERVERPROPERTY items are taken, so SELECT 1 gives error 102 here
            ' where SQL Server returns 1.
            If Not p.TryKeyword("FROM") Then
                rs.Columns.AddRange(items.Select(Function(i) New Column With {.Name = "", .Type = "nvarchar"}))
                rs.Rows.Add(items.Select(Function(i) DirectCast(i, KeyValuePair(Of String, Object)).Value).ToArray())
                Return rs
            End If
            Dim parts = p.QualifiedName()
            Dim t = SystemView(parts, session)
            If t Is Nothing Then t = FindTable(parts, session, True)
            Dim columns = t.Columns
            ' ORDER BY and GROUP BY are not read: after the WHERE they start a new statement and
            ' give error 102. Rows come back in the order they were stored.
            Dim rows = Where(p, t, columns)
            Dim indexes As New List(Of Integer)
            For Each item In items
                If TypeOf item Is String AndAlso CStr(item) = "*" Then
                    indexes.AddRange(Enumerable.Range(0, columns.Count))
                Else
                    indexes.Add(ColumnIndex(columns, CStr(item), t.Name))
                End If
            Next
            rs.Columns.AddRange(indexes.Select(Function(i) columns(i)))
            For Each row In rows
                Dim cells = row.Elements("v").ToList()
                rs.Rows.Add(indexes.Select(Function(i) Typed(cells(i), columns(i).Type)).ToArray())
            Next
            Return rs
        End Function

        Private Function ServerProperty(name As String) As Object
            Select Case name.ToLowerInvariant()
                Case "instancedefaultdatapath" : Return DataFolder & Path.DirectorySeparatorChar
                Case "instancedefaultbackuppath" : Return BackupFolder
                Case "servername" : Return "WELVETIAS"
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>sys.databases, [db].sys.database_files and INFORMATION_SCHEMA.COLUMNS as tables.</summary>
        Private Function SystemView(parts As List(Of String), session As Session) As TableRef
            If parts.Count < 2 Then Return Nothing
            Dim view = (parts(parts.Count - 2) & "." & parts(parts.Count - 1)).ToLowerInvariant()
            Dim dbName = If(parts.Count >= 3, parts(0), session.Database)
            Dim t As New TableRef With {.Name = view, .Element = New XElement("table")}
            Select Case view
                Case "sys.databases"
                    ' sys.databases has only a name column here and lists master and the database
                    ' folders, not tempdb, model or msdb. Other columns such as database_id give
                    ' error 207.
                    AddColumns(t, "name")
                    AddRow(t, "master")
                    For Each d In New DirectoryInfo(DataFolder).GetDirectories().Where(Function(x) File.Exists(Path.Combine(x.FullName, "database.xml")))
                        AddRow(t, d.Name)
                    Next
                Case "sys.database_files"
                    AddColumns(t, "name", "type_desc", "physical_name")
                    ' master's file list is empty here, where SQL Server lists master's data and
                    ' log files.
                    If Not dbName.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                        For Each f In Load(Folder(dbName)).Root.Elements("file")
                            AddRow(t, CStr(f.Attribute("name")), CStr(f.Attribute("type")), CStr(f.Attribute("physical")))
                        Next
                    End If
                Case "information_schema.columns"
                    AddColumns(t, "TABLE_SCHEMA", "TABLE_NAME", "COLUMN_NAME", "DATA_TYPE")
                    If Not dbName.Equals("master", StringComparison.OrdinalIgnoreCase) Then
                        For Each table In Load(Folder(dbName)).Root.Elements("table")
                            For Each c In table.Elements("column")
                                AddRow(t, CStr(table.Attribute("schema")), CStr(table.Attribute("name")), CStr(c.Attribute("name")), CStr(c.Attribute("type")))
                            Next
                        Next
                    End If
                Case Else
                    Return Nothing
            End Select
            Return t
        End Function

        Private Shared Sub AddColumns(t As TableRef, ParamArray names As String())
            For Each n In names
                t.Element.Add(New XElement("column", New XAttribute("name", n), New XAttribute("type", "nvarchar")))
            Next
        End Sub

        Private Shared Sub AddRow(t As TableRef, ParamArray values As String())
            t.Element.Add(New XElement("row", values.Select(Function(v) Cell(v))))
        End Sub

#End Region

    End Class

    ''' <summary>Tokens of T-SQL: names (bare, [bracketed] or "quoted"), strings, numbers, @parameters and symbols.</summary>
    Friend Class Parser
        Private ReadOnly Tokens As New List(Of KeyValuePair(Of Char, String))
        Private ReadOnly Parameters As Dictionary(Of String, Object)
        Public Position As Integer

        Public Sub New(sql As String, parameters As Dictionary(Of String, Object))
            Me.Parameters = parameters
            Dim i = 0
            While i < sql.Length
                Dim c = sql(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    While i < sql.Length AndAlso sql(i) <> vbLf
                        i += 1
                    End While
                ElseIf c = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                    Dim e = sql.IndexOf("*/", i + 2)
                    i = If(e < 0, sql.Length, e + 2)
                ElseIf c = "["c OrElse c = """"c Then
                    Tokens.Add(New KeyValuePair(Of Char, String)("B"c, Quoted(sql, i, If(c = "["c, "]"c, """"c))))
                ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                    If c <> "'"c Then i += 1
                    Tokens.Add(New KeyValuePair(Of Char, String)("S"c, Quoted(sql, i, "'"c)))
                ElseIf Char.IsDigit(c) OrElse (c = "-"c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1)) AndAlso Not LastIsValue()) Then
                    Dim start = i
                    i += 1
                    While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                        i += 1
                    End While
                    Tokens.Add(New KeyValuePair(Of Char, String)("N"c, sql.Substring(start, i - start)))
                ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                    Dim start = i
                    i += 1
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "@"c OrElse sql(i) = "$"c OrElse sql(i) = "#"c)
                        i += 1
                    End While
                    Dim word = sql.Substring(start, i - start)
                    Tokens.Add(New KeyValuePair(Of Char, String)(If(c = "@"c, "P"c, "W"c), word))
                Else
                    Dim two = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                    If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" Then
                        Tokens.Add(New KeyValuePair(Of Char, String)("Y"c, two))
                        i += 2
                    Else
                        Tokens.Add(New KeyValuePair(Of Char, String)("Y"c, c.ToString()))
                        i += 1
                    End If
                End If
            End While
        End Sub

        ''' <summary>
        ''' The text from the opening character at i to its closing one, where a doubled closing
        ''' character stands for itself; i moves past the closing character.
        ''' </summary>
        Private Shared Function Quoted(sql As String, ByRef i As Integer, close As Char) As String
            Dim sb As New StringBuilder()
            i += 1
            While i < sql.Length
                If sql(i) = close Then
                    If i + 1 < sql.Length AndAlso sql(i + 1) = close Then
                        sb.Append(close)
                        i += 2
                        Continue While
                    End If
                    Exit While
                End If
                sb.Append(sql(i))
                i += 1
            End While
            i += 1
            Return sb.ToString()
        End Function

        Private Function LastIsValue() As Boolean
            If Tokens.Count = 0 Then Return False
            Dim last = Tokens(Tokens.Count - 1)
            Return last.Key <> "Y"c OrElse last.Value = ")"
        End Function

        Public ReadOnly Property AtEnd As Boolean
            Get
                Return Position >= Tokens.Count
            End Get
        End Property

        Private Function Peek() As KeyValuePair(Of Char, String)
            If AtEnd Then Return New KeyValuePair(Of Char, String)("E"c, "")
            Return Tokens(Position)
        End Function

        Private Function Near() As SqlError
            Return New SqlError(102, "Incorrect syntax near '" & If(AtEnd, "end of batch", Peek().Value) & "'.")
        End Function

        Public Sub Skip()
            Position += 1
        End Sub

        Public Function PeekWord() As String
            Return If(Peek().Key = "W"c, Peek().Value, "")
        End Function

        Public Function PeekIsBracketed() As Boolean
            Return Peek().Key = "B"c
        End Function

        Public Function PeekIsName() As Boolean
            Return Peek().Key = "W"c OrElse Peek().Key = "B"c
        End Function

        Public Function PeekSymbol(s As String) As Boolean
            Return Peek().Key = "Y"c AndAlso Peek().Value = s
        End Function

        Public Function TrySymbol(s As String) As Boolean
            If Not PeekSymbol(s) Then Return False
            Position += 1
            Return True
        End Function

        Public Sub ExpectSymbol(s As String)
            If Not TrySymbol(s) Then Throw Near()
        End Sub

        Public Function TryKeyword(word As String) As Boolean
            If Not PeekWord().Equals(word, StringComparison.OrdinalIgnoreCase) Then Return False
            Position += 1
            Return True
        End Function

        Public Sub ExpectKeyword(word As String)
            If Not TryKeyword(word) Then Throw Near()
        End Sub

        Public Function Keyword() As String
            If Peek().Key <> "W"c Then Throw Near()
            Position += 1
            Return Tokens(Position - 1).Value.ToUpperInvariant()
        End Function

        Public Function Name() As String
            If Not PeekIsName() Then Throw Near()
            Position += 1
            Return Tokens(Position - 1).Value
        End Function

        ''' <summary>A dotted name; an empty part (db..table) stands for the default schema.</summary>
        Public Function QualifiedName() As List(Of String)
            Dim parts As New List(Of String) From {Name()}
            While TrySymbol(".")
                If PeekSymbol(".") Then
                    parts.Add("")
                    Continue While
                End If
                parts.Add(Name())
            End While
            Return parts
        End Function

        Public Function [Operator]() As String
            If Peek().Key <> "Y"c OrElse Not {"=", "<>", "!=", "<", ">", "<=", ">="}.Contains(Peek().Value) Then Throw Near()
            Position += 1
            Return Tokens(Position - 1).Value
        End Function

        ''' <summary>A literal, NULL, or a parameter's value.</summary>
        Public Function Value() As Object
            Dim t = Peek()
            Select Case t.Key
                Case "S"c
                    Position += 1
                    Return t.Value
                Case "N"c
                    Position += 1
                    Return Decimal.Parse(t.Value, Globalization.CultureInfo.InvariantCulture)
                Case "P"c
                    Position += 1
                    If Not Parameters.ContainsKey(t.Value) Then Throw New SqlError(137, "Must declare the scalar variable """ & t.Value & """.")
                    Return Parameters(t.Value)
                Case "W"c
                    If t.Value.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                        Position += 1
                        Return Nothing
                    End If
            End Select
            Throw Near()
        End Function
    End Class

End Namespace
