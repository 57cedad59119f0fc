Imports System.IO
Imports Xunit

''' <summary>
''' Each job of the add-on through its exe, as a user runs it on the stand-in client.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Each script command is one line ending in a line feed. The first command opens the errors
    ''' screen from its menu, and the second prints the screen with its rows.
    ''' </summary>
    Private Const OpenErrors As String = "menu IXVINOR_EDI_ERRORS" & vbLf
    Private Const ShowErrors As String = "show IXVINOR_EDI_ERRORS" & vbLf

    <Fact>
    Public Sub StartInstallsTheToolTablesAsManagerAndSaysItIsReady()
        Dim co As New Company
        ' An empty script starts the add-on and does nothing else. The tool tables must exist
        ' afterwards, and the exit code must be zero.
        Dim output As String() = co.Run("")
        Company.HasLine(output, "[status] B1-EDI initialisé")
        Assert.Contains("U_Value", co.Columns("@IXVINOR_SETTINGS"))
        Assert.Contains("U_Text", co.Columns("@IXVINOR_LOG"))
        Assert.Equal(0, co.ExitCode)
    End Sub

    <Fact>
    Public Sub StartWarnsWhenTheImportDatabaseCannotBeQueriedAndGoesOn()
        Dim co As New Company
        ' Creating an unrelated table gives the import database a file but no Import_Entete table.
        ' The test query therefore fails, and start must report the failure and still reach the
        ' initialised status.
        co.Execute("CREATE TABLE Autre (Id INTEGER)", co.FileIn("SBO_TEST_B1EDIImport.db"))
        Dim output As String() = co.Run("")
        Company.HasLine(output, "[message] Requête de test de connexion : select top 1 ""EntryB1EDI"" from ""SBO_TEST_B1EDIImport"".""Import_Entete""")
        Company.HasLine(output, "[message] Erreur lors de la vérification de l'existance de la base SBO_TEST_B1EDIImport")
        Company.HasLine(output, "[status] B1-EDI initialisé")
    End Sub

    <Fact>
    Public Sub ErrorsScreenListsRecentOpenErrorsNewestFirstWithTheirDescription()
        Dim co As New Company
        ' The files range from one hour to five days old. old.edi, at five days, is expected to
        ' fall outside the default window. gone.edi sits in Aborded, not Err, so it is expected to
        ' be left out too.
        co.ErrorFile("Err", "none.edi", TimeSpan.FromHours(1))
        ' The content is cut off before its closing tags. Like none.edi, which has no content, it
        ' must be shown as Inconnu with the corrupt-file description.
        co.ErrorFile("Err", "bad.edi", TimeSpan.FromHours(2), "<ExceptionSBO><Message>coupé")
        co.ErrorFile("Err", "sbo.edi", TimeSpan.FromDays(1), "<ExceptionSBO><Message>Article inconnu</Message></ExceptionSBO>")
        co.ErrorFile("Err", "pre.edi", TimeSpan.FromDays(2), "<ExceptionPrestataire><Message>Refus du prestataire</Message></ExceptionPrestataire>")
        co.ErrorFile("Err", "sys.edi", TimeSpan.FromDays(3), "<IOException><Message>Disque plein</Message></IOException>")
        co.ErrorFile("Err", "old.edi", TimeSpan.FromDays(5))
        co.ErrorFile("Aborded", "gone.edi", TimeSpan.FromHours(1))
        Dim rows As List(Of String()) = Company.Rows(co.Run(OpenErrors & ShowErrors))
        ' Column 3 holds the file name. Rows come newest first: none.edi (1 h), bad.edi (2 h),
        ' sbo.edi (1 day), pre.edi (2 days), sys.edi (3 days).
        Assert.Equal({"none.edi", "bad.edi", "sbo.edi", "pre.edi", "sys.edi"}, rows.Select(Function(r) r(3)))
        ' Column 4 is the error type, taken from the root element of the file's content:
        ' ExceptionSBO, ExceptionPrestataire, or any other exception for Systeme.
        Assert.Equal({"Inconnu", "Inconnu", "Erreur SBO", "Erreur Prestataire", "Erreur Systeme"}, rows.Select(Function(r) r(4)))
        ' Column 5 is the Message element's text, or the corrupt-file text when no readable
        ' message exists.
        Assert.Equal({"Fichier d'erreur absent ou corrompu", "Fichier d'erreur absent ou corrompu", "Article inconnu", "Refus du prestataire", "Disque plein"}, rows.Select(Function(r) r(5)))
        Assert.All(rows, Sub(r) Assert.Equal({"Import commandes", "A Traité"}, r.Take(2)))
    End Sub

    <Fact>
    Public Sub AbandonThenRetryMovesTheSelectedFiles()
        Dim co As New Company
        co.ErrorFile("Err", "new.edi", TimeSpan.FromHours(1))
        co.ErrorFile("Err", "old.edi", TimeSpan.FromHours(2))
        ' Clicking row -1 must be cancelled. Row 1 is then old.edi, the older file, which is
        ' abandoned. chAllErr is pressed so the listing still shows old.edi as row 1, now Annulé.
        ' Clicking it again and pressing bRestart moves it on.
        Dim output As String() = co.Run(OpenErrors & "click IXVINOR_EDI_ERRORS ZeErrors -1" & vbLf &
            "click IXVINOR_EDI_ERRORS ZeErrors 1" & vbLf & "press IXVINOR_EDI_ERRORS bAbord" & vbLf &
            "press IXVINOR_EDI_ERRORS chAllErr" & vbLf & ShowErrors &
            "click IXVINOR_EDI_ERRORS ZeErrors 1" & vbLf & "press IXVINOR_EDI_ERRORS bRestart" & vbLf & ShowErrors)
        Company.HasLine(output, "[cancelled] click IXVINOR_EDI_ERRORS ZeErrors -1")
        Company.HasLine(output, "[row] 1 Import commandes | Annulé | ")
        ' After the retry, old.edi is only in ForRetry. It must have left Aborded, and new.edi
        ' must stay untouched in Err.
        Assert.True(File.Exists(co.FileIn("imp1", "ForRetry", "old.edi")))
        Assert.False(File.Exists(co.FileIn("imp1", "Aborded", "old.edi")))
        Assert.True(File.Exists(co.FileIn("imp1", "Err", "new.edi")))
        ' All printed rows are gathered across both shows. Only new.edi is expected, so the
        ' retried file and the cancelled row are expected to leave no printed row.
        Assert.Equal({"new.edi"}, Company.Rows(output).Select(Function(r) r(3)))
    End Sub

    <Fact>
    Public Sub DoubleClickOpensTheRowsFileWhereItLies()
        Dim co As New Company
        co.ErrorFile("Err", "a.edi", TimeSpan.FromHours(1))
        Dim output As String() = co.Run(OpenErrors & "dblclick IXVINOR_EDI_ERRORS ZeErrors 0" & vbLf)
        ' Mono finds the file but reaches no opener for a document (see README).
        Company.HasLine(output, "[status] B1-EDI : frmErrors.ItemEvent : Access denied")
    End Sub

    <Fact>
    Public Sub OptionsAndPositionAreKeptForTheNextDisplay()
        Dim co As New Company
        ' A day count of 7 is applied, the screen is moved to 10,20, closed and reopened. The
        ' second display must bring back both the position and the day count.
        Dim output As String() = co.Run(OpenErrors & "set IXVINOR_EDI_ERRORS tNbDays 7" & vbLf & "press IXVINOR_EDI_ERRORS bRefresh" & vbLf &
            "move IXVINOR_EDI_ERRORS 10 20" & vbLf & "close IXVINOR_EDI_ERRORS" & vbLf & OpenErrors & ShowErrors)
        Company.HasLine(output, "[form] IXVINOR_EDI_ERRORS type=IXVINOR_EDI_ERROR mode=fm_OK_MODE visible=True left=10 top=20 ")
        Company.HasLine(output, "[field] tNbDays = 7")
    End Sub

    <Fact>
    Public Sub AutoRefreshReopensTheScreenWhileErrorsRemain()
        Dim co As New Company
        co.ErrorFile("Err", "a.edi", TimeSpan.FromHours(1))
        ' With auto refresh on and an interval of 0, closing the screen and waiting three seconds
        ' must reopen it by itself, because a.edi is still in Err.
        Dim output As String() = co.Run(OpenErrors & "press IXVINOR_EDI_ERRORS chAutoRef" & vbLf & "set IXVINOR_EDI_ERRORS tRefrInter 0" & vbLf &
            "press IXVINOR_EDI_ERRORS bRefresh" & vbLf & "close IXVINOR_EDI_ERRORS" & vbLf & "wait 3" & vbLf & ShowErrors)
        Company.HasLine(output, "[form] IXVINOR_EDI_ERRORS type=IXVINOR_EDI_ERROR mode=fm_OK_MODE visible=True ")
        Assert.Equal({"a.edi"}, Company.Rows(output).Select(Function(r) r(3)))
    End Sub

    <Fact>
    Public Sub InstallationAddsTheMissingParameterFields()
        ' The company starts with a parameter table that lacks U_Name, U_SqlComp and U_ExpDir.
        Dim co As New Company("CREATE TABLE ""@IXVINOR_EDI_PARAMS"" (""Code"" TEXT PRIMARY KEY, ""Name"" TEXT, ""U_Type"" TEXT, ""U_FileType"" TEXT, ""U_Objtype"" TEXT, ""U_ErrDir"" TEXT)")
        ' "answer 1" is queued before the menu command, so it answers yes to the installation
        ' question.
        Dim output As String() = co.Run("answer 1" & vbLf & "menu IXVINOR_B_EDIINS" & vbLf)
        Company.HasLine(output, "[message] Voulez-vous effectuer les installations dédiées à B1-EDI ? ")
        ' The missing columns must be appended after the existing ones, in this order.
        Assert.Equal({"Code", "Name", "U_Type", "U_FileType", "U_Objtype", "U_ErrDir", "U_Name", "U_SqlComp", "U_ExpDir"}, co.Columns("@IXVINOR_EDI_PARAMS"))
    End Sub

    <Fact>
    Public Sub AddIsRefusedWhenTheExportFolderIsMissing()
        Dim co As New Company
        ' The export folder is never created here. The add must be cancelled with a message naming
        ' the folder, and the check itself must not create the folder.
        Dim output As String() = co.Run("open 133 F1" & vbLf & "add F1 13 5" & vbLf)
        Company.HasLine(output, "[message] Contrôle EDI : le répertoire d'export """ & co.FileIn("export") & """ n'existe pas.")
        Company.HasLine(output, "[cancelled] add F1 13 5")
        Assert.False(Directory.Exists(co.FileIn("export")))
    End Sub

    <Fact>
    Public Sub AddedDocumentIsExportedAndReported()
        Dim co As New Company
        ' With the folder present, the added document gets number 1005, and its export is written
        ' as INV_1005.xml.
        Directory.CreateDirectory(co.FileIn("export"))
        Dim output As String() = co.Run("open 133 F1" & vbLf & "add F1 13 5" & vbLf)
        Company.HasLine(output, "[message] Un traitement EDI s'est éxécuté : " & co.FileIn("export", "INV_1005.xml"))
        Assert.Contains("<DocNum>1005</DocNum>", File.ReadAllText(co.FileIn("export", "INV_1005.xml")))
    End Sub

    <Fact>
    Public Sub EDIButtonExportsASavedDocumentAndRefusesAnUnsavedOne()
        Dim co As New Company
        Directory.CreateDirectory(co.FileIn("export"))
        ' ORDER is opened and shown first. Pressing the EDI button on the unsaved F1 must be
        ' refused. After the add, "answer 1" answers yes to the question to export 1005 again,
        ' which the second press asks.
        Dim output As String() = co.Run("open 139 ORDER" & vbLf & "show ORDER" & vbLf & "open 133 F1" & vbLf & "press F1 IXVINOR_EDI" & vbLf &
            "add F1 13 5" & vbLf & "answer 1" & vbLf & "press F1 IXVINOR_EDI" & vbLf & "show F1" & vbLf)
        ' TakeWhile stops at F1's first form line, so only the output before it is searched, and
        ' ORDER must not carry the EDI button.
        Assert.DoesNotContain("[field] IXVINOR_EDI = Traitements EDI", output.TakeWhile(Function(l) Not l.StartsWith("[form] F1")))
        Company.HasLine(output, "[message] Le document doit être sauvegarder afin de procéder aux traitements EDI")
        Company.HasLine(output, "[message] Voulez-vous exporter à nouveau le document n°1005 ? [Oui/Non] -> 1")
        Company.HasLine(output, "[message] Document exporté : " & co.FileIn("export", "INV_1005.xml"))
        Company.HasLine(output, "[field] IXVINOR_EDI = Traitements EDI")
    End Sub

    <Fact>
    Public Sub ClientShutdownEndsTheAddOn()
        Dim co As New Company
        ' A quit from the client alone must end the add-on with exit code zero.
        co.Run("quit" & vbLf)
        Assert.Equal(0, co.ExitCode)
    End Sub

    <Fact>
    Public Sub NbDaysThatIsNotANumberListsEveryFileWhateverItsAge()
        Dim co As New Company
        co.ErrorFile("Err", "old.edi", TimeSpan.FromDays(5))
        ' tNbDays is set with no value, which is not a number. The five-day-old file must then be
        ' listed, showing that no age limit applies.
        Dim output As String() = co.Run(OpenErrors & "set IXVINOR_EDI_ERRORS tNbDays" & vbLf & "press IXVINOR_EDI_ERRORS bRefresh" & vbLf & ShowErrors)
        Assert.Equal({"old.edi"}, Company.Rows(output).Select(Function(r) r(3)))
        ' No output line may contain LoadFiles, so the empty value must not surface as an error
        ' from that loading routine.
        Assert.DoesNotContain(output, Function(l) l.Contains("LoadFiles"))
    End Sub

    <Fact>
    Public Sub FilterLinesBeforeAnyEventsLineAreIgnored()
        Dim co As New Company
        Dim app As String = co.FileIn("app")
        Directory.CreateDirectory(app)
        ' The test's build folder is copied so that FORMEVENTS.txt can be edited without touching
        ' the copy other tests use.
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, Path.Combine(app, Path.GetFileName(file)))
        Next
        ' A filter line for form 133 is put before the file's first events line. Start must ignore
        ' it and still reach the initialised status.
        IO.File.WriteAllText(Path.Combine(app, "FORMEVENTS.txt"), ">133" & vbLf & IO.File.ReadAllText(Path.Combine(app, "FORMEVENTS.txt")))
        ' The run uses the copied folder, so the edited events file is the one read.
        Dim output As String() = co.Run("", app)
        Company.HasLine(output, "[status] B1-EDI initialisé")
        Assert.Equal(0, co.ExitCode)
    End Sub

End Class
