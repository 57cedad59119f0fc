Imports System.IO
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' A stand-in company made for one test, in its own folder, and the add-on's exe run on it as a user
''' runs it: actions on standard input, the printed lines back.
''' </summary>
Public Class Company

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named with a GUID in "N" form, so two
    ''' instances do not share files.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "b1edi_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Execute and Columns use this file by default, and Run passes it to the exe through
    ''' SBO_COMPANY_DB.
    ''' </summary>
    Public ReadOnly DbFile As String = Path.Combine(Dir, "SBO_TEST.db")
    ''' <summary>
    ''' Run sets this only after the exe exits within the wait, so it keeps the last finished run's
    ''' code.
    ''' </summary>
    Public ExitCode As Integer

    ''' <summary>An import row with an error folder, an invoice export row and invoice 5 (n°1005).</summary>
    Public Const Standard As String =
        "CREATE TABLE ""@IXVINOR_EDI_PARAMS"" (""Code"" TEXT PRIMARY KEY, ""Name"" TEXT, ""U_Type"" TEXT, ""U_Name"" TEXT, ""U_FileType"" TEXT, ""U_Objtype"" TEXT, ""U_SqlComp"" TEXT, ""U_ErrDir"" TEXT, ""U_ExpDir"" TEXT);" &
        "INSERT INTO ""@IXVINOR_EDI_PARAMS"" VALUES ('IMP1', 'IMP1', 'I', 'Import commandes', 'XML', '17', '', '{dir}/imp1', NULL);" &
        "INSERT INTO ""@IXVINOR_EDI_PARAMS"" VALUES ('EXP1', 'EXP1', 'E', 'Export factures', 'XML', '13', '', '', '{dir}/export');" &
        "CREATE TABLE OINV (""DocEntry"" INTEGER PRIMARY KEY, ""DocNum"" INTEGER, ""CardCode"" TEXT);" &
        "INSERT INTO OINV VALUES (5, 1005, 'C001');"

    ''' <summary>
    ''' The folder must exist before SQLite can create the database file in it; other SQL given here
    ''' replaces the Standard tables entirely.
    ''' </summary>
    Public Sub New(Optional ByVal pSql As String = Standard)
        Directory.CreateDirectory(Dir)
        Execute(pSql)
    End Sub

    Public Sub Execute(ByVal pSql As String, Optional ByVal pFile As String = Nothing)
        ' Every "{dir}" becomes this company's folder, so Standard's '{dir}/imp1' points inside
        ' it; pFile targets another database file instead.
        Using connection As New SqliteConnection("Data Source=" & If(pFile, DbFile)), command As New SqliteCommand(pSql.Replace("{dir}", Dir), connection)
            connection.Open()
            ' The whole string runs in one call, which is how Standard's several
            ' semicolon-separated statements all apply.
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Columns(ByVal pTable As String) As List(Of String)
        Dim names As New List(Of String)
        Using connection As New SqliteConnection("Data Source=" & DbFile), command As New SqliteCommand("SELECT name FROM pragma_table_info(@t)", connection)
            connection.Open()
            command.Parameters.AddWithValue("@t", pTable)
            Using reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    names.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Return names
    End Function

    ''' <summary>A failed import file in imp1\pFolder, with its description when given, dated pAge ago.</summary>
    Public Sub ErrorFile(ByVal pFolder As String, ByVal pName As String, ByVal pAge As TimeSpan, Optional ByVal pDescription As String = Nothing)
        ' imp1 is the import row's error folder in Standard, so pFolder is a subfolder of it.
        Dim file As String = Path.Combine(Dir, "imp1", pFolder, pName)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "EDI")
        ' Backdating gives the file an age; TimeSpan.FromDays(3) stamps it three days before now.
        IO.File.SetLastWriteTime(file, Now - pAge)
        If pDescription Is Nothing Then Exit Sub
        ' The description goes to imp1/ErrDesc under the file's name plus ".xml", so "a.edi" gives
        ' "a.edi.xml", backdated the same way.
        Dim description As String = Path.Combine(Dir, "imp1", "ErrDesc", pName & ".xml")
        Directory.CreateDirectory(Path.GetDirectoryName(description))
        IO.File.WriteAllText(description, pDescription)
        IO.File.SetLastWriteTime(description, Now - pAge)
    End Sub

    Public Function FileIn(ByVal ParamArray pParts() As String) As String
        ' The folder comes first, so FileIn("export", "x.xml") gives Dir/export/x.xml.
        Return Path.Combine({Dir}.Concat(pParts).ToArray)
    End Function

    ''' <summary>Starts the exe (of pExeDir, else the built one), waits for its start, then gives it the actions.</summary>
    Public Function Run(ByVal pActions As String, Optional ByVal pExeDir As String = Nothing) As String()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(If(pExeDir, AppDomain.CurrentDomain.BaseDirectory), "B1EDIAddOn.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("SBO_COMPANY_DB") = DbFile
        ' MONO_IOMAP=all lets Mono resolve paths regardless of case and backslashes.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Per-user data goes into the company folder, so separate instances keep it apart.
        info.EnvironmentVariables("XDG_DATA_HOME") = Path.Combine(Dir, "home")
        Using addOn As Process = Process.Start(info)
            ' Reading starts before any input is written, so a full output pipe cannot stall the
            ' exe.
            Dim output As Task(Of String) = addOn.StandardOutput.ReadToEndAsync()
            ' The wait-for-start action always comes first, then the actions with "{dir}" expanded
            ' as in Execute.
            addOn.StandardInput.Write("await B1-EDI initialis" & vbLf & pActions.Replace("{dir}", Dir))
            ' Closing input ends the actions, letting the exe finish.
            addOn.StandardInput.Close()
            ' 120000 ms is two minutes; on timeout the exe is killed and its output so far becomes
            ' the exception message.
            If Not addOn.WaitForExit(120000) Then
                addOn.Kill()
                Throw New TimeoutException(output.Result)
            End If
            ExitCode = addOn.ExitCode
            Return output.Result.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>The cells of the grid rows that the last "show" printed.</summary>
    Public Shared Function Rows(ByVal pOutput As String()) As List(Of String())
        ' With no "[form] " line this is -1, and Skip(-1) skips nothing, so every row counts.
        Dim lastShow As Integer = Array.FindLastIndex(pOutput, Function(l) l.StartsWith("[form] "))
        ' "[row] 2 * a | b": IndexOf from 6 finds the space after "2", leaving "* a | b"; the trim
        ' gives "a | b", split into {"a", "b"}.
        Return pOutput.Skip(lastShow).Where(Function(l) l.StartsWith("[row] ")).
            Select(Function(l) l.Substring(l.IndexOf(" ", 6) + 1).TrimStart("*"c, " "c).Split({" | "}, StringSplitOptions.None)).ToList
    End Function

    Public Shared Sub HasLine(ByVal pOutput As String(), ByVal pStart As String)
        ' The failure message lists every output line, showing what was printed instead.
        Assert.True(pOutput.Any(Function(l) l.StartsWith(pStart)), "no line starting with " & pStart & " in:" & vbLf & String.Join(vbLf, pOutput))
    End Sub

End Class
