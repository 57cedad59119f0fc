' Lists EDI import files that ended in error, read from each import's error folder, in an SAP
' Business One grid, and lets the user send selected files to a retry or abandon folder or open
' them. Show creates the hidden form once from its SRF, restores the saved options into the form's
' user data sources, fills the grid through LoadFiles and then displays it. LoadFiles walks the
' import parameter rows, makes sure the subfolders exist and collects the file names; ScanFiles
' turns each file into a grid row, using the matching XML description for the error. ItemEvent
' saves the options and handles buttons and clicks, and ExecRefresh reopens the form through
' Show(True) once the refresh interval has elapsed since LastScan.
Imports System.Xml
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib
Imports B1_EDI_FileFormat
Imports System.IO.File
Imports System.IO
Imports System.Diagnostics
Imports System.Net.Mail
Imports SAPbobsCOM
Imports SAPbouiCOM

Public Class frmErrors

    ''' <summary>
    ''' Time of the last grid fill, set by LoadFiles and compared by ExecRefresh with the saved
    ''' interval; it starts at class load, so the first automatic refresh waits one full interval.
    ''' </summary>
    Private Shared LastScan As Date = Now
    ''' <summary>
    ''' Written into the SRF as the form uid, so FormExists, Forms.Item and the event handlers all
    ''' reach the same single instance.
    ''' </summary>
    Private Shared FormUID As String = "IXVINOR_EDI_ERRORS"

    ''' <summary>
    ''' With modeTimer True (the ExecRefresh call), a hidden form whose grid ends up empty is closed
    ''' instead of shown.
    ''' </summary>
    Public Shared Sub Show(Optional ByVal modeTimer As Boolean = False)

        Dim oXMLdoc As System.Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid

        Try

            ' An existing form is reused and only refilled below; the SRF is loaded just the first
            ' time.
            If Not SBOTools.FormExists(FormUID) Then

                oXMLdoc = SBOTools.LoadAndCleanSRF(My.Application.Info.DirectoryPath & "\frmErrors.srf")

                ' The form is created invisible so its data sources, grid and settings can be
                ' prepared, or the form closed in timer mode, before the user sees it.
                oXMLdoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID
                oXMLdoc.SelectSingleNode("/Application/forms/action/form/@visible").Value = "0"

                SBOApp.LoadBatchActions(oXMLdoc.InnerXml)

            End If

            ' On récupère les params

            oForm = SBOApp.Forms.Item(FormUID)

            ' Defaults are auto-refresh off, 15 minutes, open errors only and 3 days; these must
            ' be set before LoadFiles, which reads AllErrors, and ScanFiles, which reads the days
            ' field.
            oForm.DataSources.UserDataSources.Item("AutoRefr").ValueEx = LocalGetSetting("B1-EDI", "FrmErr", "AutoRefr", "N")
            oForm.DataSources.UserDataSources.Item("Interval").ValueEx = LocalGetSetting("B1-EDI", "FrmErr", "Interval", 15)
            oForm.DataSources.UserDataSources.Item("AllErrors").ValueEx = LocalGetSetting("B1-EDI", "FrmErr", "AllErrors", "N")
            oForm.DataSources.UserDataSources.Item("NbDays").ValueEx = LocalGetSetting("B1-EDI", "FrmErr", "NbDays", 3)

            LoadFiles()

            oGrid = oForm.Items.Item("ZeErrors").Specific

            ' Automatic refreshes only pop up the form when there is at least one error; a form
            ' the user already has on screen stays open even if empty.
            If modeTimer AndAlso oGrid.DataTable.Rows.Count = 0 AndAlso Not oForm.Visible Then
                oForm.Close()
                Exit Sub
            End If

            If oForm.Visible = False Then

                ' Saved layout is applied only on first display, then the grid's column settings
                ' are enabled under ZeErrors.
                SBOTools.FormLoadSettings("B1-EDI", FormUID, True, False, "")

                oForm.Settings.MatrixUID = "ZeErrors"
                oForm.Settings.Enabled = True

                oForm.Visible = True

            Else

                oForm.Select()

            End If

        Catch ex As Exception

            SBOTools.SetStatusBarMessage("B1-EDI : frmErrors.Show : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", (SAPbouiCOM.BoMessageTime.bmt_Long), True)

        End Try

    End Sub

    ''' <summary>
    ''' Before-action events save the layout on close and cancel clicks on the grid's title row;
    ''' after-action events handle button presses, row selection and double-clicks on the grid.
    ''' </summary>
    Public Shared Sub ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim oTargetFolder As String
        Dim oRs As SAPbobsCOM.Recordset
        Dim oGrid As SAPbouiCOM.Grid

        Try

            oForm = SBOApp.Forms.Item(pFormUID)

            If pEvent.BeforeAction Then

                Select Case pEvent.EventType

                    Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE

                        SBOTools.FormSaveSettings("B1-EDI", FormUID, True, False, "")

                    Case SAPbouiCOM.BoEventTypes.et_CLICK

                        If pEvent.ItemUID = "ZeErrors" Then

                            ' Row -1 is the column title row; setting pBubbleEvent to False stops
                            ' the default handling of that click.
                            If pEvent.Row = -1 Then pBubbleEvent = False

                        End If

                End Select

            Else

                Select Case pEvent.EventType

                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED

                        ' Any press saves all four options, so the next Show and ExecRefresh use
                        ' them; Interval and NbDays are stored as the raw text of their fields and
                        ' converted with CInt later.
                        LocalSaveSetting("B1-EDI", "FrmErr", "AutoRefr", oForm.DataSources.UserDataSources.Item("AutoRefr").ValueEx)
                        LocalSaveSetting("B1-EDI", "FrmErr", "Interval", oForm.Items.Item("tRefrInter").Specific.string)
                        LocalSaveSetting("B1-EDI", "FrmErr", "AllErrors", oForm.DataSources.UserDataSources.Item("AllErrors").ValueEx)
                        LocalSaveSetting("B1-EDI", "FrmErr", "NbDays", oForm.Items.Item("tNbDays").Specific.string)

                        ' chAllErr switches between open errors only and open plus abandoned
                        ' files, so the grid is refilled at once.
                        If pEvent.ItemUID = "chAllErr" OrElse pEvent.ItemUID = "bRefresh" Then

                            LoadFiles()

                        End If

                        If pEvent.ItemUID = "bRestart" OrElse pEvent.ItemUID = "bAbord" Then

                            ' ForRetry for a retry, Aborded for an abandon.
                            oTargetFolder = "\ForRetry\"

                            If pEvent.ItemUID = "bAbord" Then

                                oTargetFolder = "\Aborded\"

                            End If

                            oGrid = oForm.Items.Item("ZeErrors").Specific
                            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                            Dim i As Integer
                            Dim j As Integer

                            ' The grid is sorted by date in ScanFiles, so each selected grid row
                            ' is mapped back to its data table row before its values are read.
                            For i = 0 To oGrid.Rows.SelectedRows.Count - 1

                                j = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))

                                ' Finds the error directory of the row's import; single quotes in
                                ' the code are doubled to keep the SQL literal intact.
                                oRs.DoQuery("select ""U_ErrDir"" from ""@IXVINOR_EDI_PARAMS"" where ""U_Type""='I' and ""Code""='" & oGrid.DataTable.GetValue("ImportId", j).ToString().Replace("'", "''") & "'")

                                If Not oRs.EoF Then

                                    ' A file that can't be moved (one of that name is already in the target
                                    ' folder) is reported and stays listed; the other rows are still moved.
                                    Try

                                        ' Status O rows live in Err, the others in Aborded; the
                                        ' file keeps its name in the target folder.
                                        If oGrid.DataTable.GetValue("Statut", j) = "O" Then

                                            File.Move((oRs.Fields.Item(0).Value.ToString() & "\Err\") + oGrid.DataTable.GetValue("FileName", j), (oRs.Fields.Item(0).Value.ToString() & oTargetFolder) + oGrid.DataTable.GetValue("FileName", j))

                                        Else

                                            File.Move((oRs.Fields.Item(0).Value.ToString() & "\Aborded\") + oGrid.DataTable.GetValue("FileName", j), (oRs.Fields.Item(0).Value.ToString() & oTargetFolder) + oGrid.DataTable.GetValue("FileName", j))

                                        End If

                                    Catch ex As Exception

                                        SBOTools.SetStatusBarMessage("B1-EDI : frmErrors.ItemEvent : " & ex.Message, (SAPbouiCOM.BoMessageTime.bmt_Long), True)

                                    End Try

                                End If

                            Next


                            ' Refilled so moved files leave the grid.
                            LoadFiles()

                        End If

                    Case SAPbouiCOM.BoEventTypes.et_CLICK

                        ' Clicks on a data cell, not the row header, select the row through
                        ' SBOTools.SelectGridRow.
                        If pEvent.ItemUID = "ZeErrors" AndAlso pEvent.Row > -1 AndAlso pEvent.ColUID <> "RowHeaders" Then

                            SBOTools.SelectGridRow(oForm.Items.Item("ZeErrors").Specific, pEvent)

                        End If

                    Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK

                        '-------------------------------------------------------------------------------------------------------
                        ' Le double click se produit sur la Grid des erreurs
                        '-------------------------------------------------------------------------------------------------------

                        If pEvent.ItemUID = "ZeErrors" AndAlso pEvent.Row > -1 Then

                            Dim oLine As Integer

                            oGrid = oForm.Items.Item("ZeErrors").Specific
                            ' Same mapping from sorted grid row to data table row as for the
                            ' buttons.
                            oLine = oGrid.GetDataTableRowIndex(pEvent.Row)

                            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                            oRs.DoQuery("select ""U_ErrDir"" from ""@IXVINOR_EDI_PARAMS"" where ""U_Type""='I' and ""Code""='" & oGrid.DataTable.GetValue("ImportId", oLine).ToString().Replace("'", "''") & "'")

                            If Not oRs.EoF Then

                                If oGrid.DataTable.GetValue("Statut", oLine) = "O" Then

                                    ' Process.Start on a file path opens the file with the program
                                    ' the system associates with its type.
                                    Process.Start((oRs.Fields.Item(0).Value.ToString() & "\Err\") + oGrid.DataTable.GetValue("FileName", oLine))

                                Else

                                    Process.Start((oRs.Fields.Item(0).Value.ToString() & "\Aborded\") + oGrid.DataTable.GetValue("FileName", oLine))

                                End If

                            End If

                        End If

                End Select

            End If

        Catch ex As Exception

            SBOTools.SetStatusBarMessage("B1-EDI : frmErrors.ItemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", (SAPbouiCOM.BoMessageTime.bmt_Long), True)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from disk. Freeze stops redrawing while rows are added; the unfreeze sits
    ''' after the Try so it runs even when an error was reported.
    ''' </summary>
    Private Shared Sub LoadFiles()

        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(FormUID)
        Dim oColErrTyp As SAPbouiCOM.ComboBoxColumn
        Dim oColStatut As SAPbouiCOM.ComboBoxColumn
        Dim oColImportId As SAPbouiCOM.ComboBoxColumn
        Dim oRs As SAPbobsCOM.Recordset
        Dim oGrid As SAPbouiCOM.Grid

        Dim HashImportsErrOpen As Hashtable
        Dim HashImportsErrClose As Hashtable
        Dim HashImportsDesc As Hashtable
        Dim SourceDir As System.IO.DirectoryInfo
        Dim SourceDirClose As System.IO.DirectoryInfo
        Dim SourceDirDesc As System.IO.DirectoryInfo

        Try

            oForm.Freeze(True)

            ' Set at the start of the fill, so the refresh interval counts from here even if
            ' scanning fails.
            LastScan = Now

            oGrid = oForm.Items.Item("ZeErrors").Specific
            oColStatut = CType(oGrid.Columns.Item("Statut"), SAPbouiCOM.ComboBoxColumn)
            oColImportId = CType(oGrid.Columns.Item("ImportId"), SAPbouiCOM.ComboBoxColumn)
            oColErrTyp = CType(oGrid.Columns.Item("ErreurType"), SAPbouiCOM.ComboBoxColumn)

            ' The import list is cleared and rebuilt on every fill from the parameter table, while
            ' the fixed status and error type lists are only added the first time, since the form
            ' lives on between fills.
            If oColImportId.ValidValues.Count = 0 Then

                oColImportId.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

            End If

            SBOTools.ClearComboBoxColumn(oColImportId)

            If oColStatut.ValidValues.Count = 0 Then

                ' O and C are the codes ScanFiles writes into Statut and ItemEvent tests to find
                ' the source folder.
                oColStatut.ValidValues.Add("O", "A Traité")
                oColStatut.ValidValues.Add("C", "Annulé")
                oColStatut.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

            End If

            If oColErrTyp.ValidValues.Count = 0 Then

                ' These four codes are the ones ScanFiles writes into ErreurType.
                oColErrTyp.ValidValues.Add("N", "Inconnu")
                oColErrTyp.ValidValues.Add("SBO", "Erreur SBO")
                oColErrTyp.ValidValues.Add("PRE", "Erreur Prestataire")
                oColErrTyp.ValidValues.Add("SYS", "Erreur Systeme")
                oColErrTyp.DisplayType = SAPbouiCOM.BoComboDisplayType.cdt_Description

            End If

            ' All rows are removed; ScanFiles then appends the rows of each import in turn.
            oGrid.DataTable.Rows.Clear()

            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' Only import-type parameters whose error directory is neither null nor empty are
            ' scanned.
            oRs.DoQuery("select ""Code"" , ""U_Name"", ""U_ErrDir"" from ""@IXVINOR_EDI_PARAMS"" where ""U_Type""='I' and COALESCE(cast(""U_ErrDir"" as nvarchar(4000)),'')<>''")

            While Not oRs.EoF

                '----------------------------------------------------------------
                ' Chargment des fichiers de la grid pour tous les imports
                '----------------------------------------------------------------

                HashImportsErrOpen = New Hashtable
                ' New tables for each import, keyed by file name, so files of different imports
                ' are never mixed.
                HashImportsErrClose = New Hashtable
                HashImportsDesc = New Hashtable

                ' Maps the import code stored in each row to the import name shown in the grid.
                oColImportId.ValidValues.Add(oRs.Fields.Item(0).Value.ToString(), oRs.Fields.Item(1).Value.ToString())

                ' 1 - Err Open  
                ' 2 - Err Close
                ' 3 - Desc

                Try

                    ' The four subfolders are created when missing, so reading Err and ErrDesc and
                    ' the later moves to ForRetry or Aborded find their folders.
                    If Not Directory.Exists(oRs.Fields.Item(2).Value.ToString() & "\Err") Then

                        Directory.CreateDirectory(oRs.Fields.Item(2).Value.ToString() & "\Err")

                    End If

                    If Not Directory.Exists(oRs.Fields.Item(2).Value.ToString() & "\ErrDesc") Then

                        Directory.CreateDirectory(oRs.Fields.Item(2).Value.ToString() & "\ErrDesc")

                    End If

                    If Not Directory.Exists(oRs.Fields.Item(2).Value.ToString() & "\ForRetry") Then

                        Directory.CreateDirectory(oRs.Fields.Item(2).Value.ToString() & "\ForRetry")

                    End If

                    If Not Directory.Exists(oRs.Fields.Item(2).Value.ToString() & "\Aborded") Then

                        Directory.CreateDirectory(oRs.Fields.Item(2).Value.ToString() & "\Aborded")

                    End If

                    SourceDir = New DirectoryInfo(oRs.Fields.Item(2).Value.ToString() & "\Err")

                    For Each FileItem As FileInfo In SourceDir.GetFiles()

                        HashImportsErrOpen.Add(FileItem.Name, FileItem)

                    Next

                    If oForm.DataSources.UserDataSources.Item("AllErrors").ValueEx = "Y" Then

                        SourceDirClose = New DirectoryInfo(oRs.Fields.Item(2).Value.ToString() & "\Aborded")

                        For Each FileItem As FileInfo In SourceDirClose.GetFiles()

                            ' A file present in both Err and Aborded is listed once, as an open
                            ' error.
                            If Not HashImportsErrOpen.ContainsKey(FileItem.Name) Then

                                HashImportsErrClose.Add(FileItem.Name, FileItem)

                            End If

                        Next

                    End If

                    ' Descriptions are looked up by ScanFiles under the data file name plus
                    ' ".xml".
                    SourceDirDesc = New DirectoryInfo(oRs.Fields.Item(2).Value.ToString() & "\ErrDesc")

                    For Each FileItem As FileInfo In SourceDirDesc.GetFiles()

                        If Not HashImportsDesc.Contains(FileItem.Name) Then
                            HashImportsDesc.Add(FileItem.Name, FileItem)

                        End If

                    Next


                Catch ex As Exception

                    ' On a folder error the import gets a warning, and ScanFiles still runs with
                    ' whatever files were collected before the failure.
                    SBOTools.StatusBarSetText("B1-EDI : Attention , les répertoires de l'import " & oRs.Fields.Item(1).Value.ToString() & " ne sont pas accessibles", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)

                End Try

                ' Open errors are added first, then abandoned files with pIsErrOpen False so their
                ' status becomes C.
                ScanFiles(HashImportsErrOpen, HashImportsDesc, oRs.Fields.Item(0).Value.ToString(), True)
                ScanFiles(HashImportsErrClose, HashImportsDesc, oRs.Fields.Item(0).Value.ToString(), False)

                oRs.MoveNext()

            End While

        Catch ex As Exception

            SBOTools.SetStatusBarMessage("B1-EDI : frmErrors.LoadFiles : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", (SAPbouiCOM.BoMessageTime.bmt_Long), True)

        End Try

        oForm.Freeze(False)

    End Sub

    ''' <summary>
    ''' Appends one row per file in pFiles for import pImportId, with status O or C from pIsErrOpen
    ''' and date and error from the matching entry of pFilesDesc.
    ''' </summary>
    Private Shared Sub ScanFiles(pFiles As Hashtable, pFilesDesc As Hashtable, pImportId As String, pIsErrOpen As Boolean)

        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid
        Dim LastLine As Integer
        Dim NbDayToKeep As Integer

        oForm = SBOapp.Forms.Item(FormUID)

        oGrid = oForm.Items.Item("ZeErrors").Specific


        Try
            ' An empty or non-numeric days field makes CInt throw, which switches off the age
            ' filter.
            NbDayToKeep = CInt(oForm.Items.Item("tNbDays").Specific.string)
        Catch ex As Exception
            NbDayToKeep = Integer.MaxValue
        End Try


        ' Counting starts after the rows of earlier imports, so LastLine always indexes the row
        ' just added.
        LastLine = oGrid.Rows.Count - 1

        For Each File As System.IO.FileInfo In pFiles.Values

            Dim ex As Exception
            Dim FileModifyDate As Date

            ex = Nothing
            FileModifyDate = Nothing

            ' With a description, its write time gives the date and its content is deserialised
            ' into the stored exception; a read or parse failure leaves ex Nothing while keeping
            ' that date.
            If pFilesDesc.ContainsKey(File.Name & ".xml") Then

                Try

                    FileModifyDate = CType(pFilesDesc(File.Name & ".xml"), System.IO.FileInfo).LastWriteTime
                    ex = Exceptions.GetSerialisedException(FileRead(CType(pFilesDesc(File.Name & ".xml"), System.IO.FileInfo).FullName, False, True, Nothing, True))

                Catch exnull As Exception

                    ex = Nothing

                End Try

            Else

                ' Without a description the date comes from the data file itself and ex stays
                ' Nothing.
                FileModifyDate = File.LastWriteTime

            End If

            ' A file stays listed while its date plus NbDays reaches today's midnight: with 3 days
            ' on day 10, a file from day 7 at 09:00 is kept, one from day 6 at 23:00 is dropped.
            ' NbDays that is not a number (Integer.MaxValue) keeps every file whatever its age.
            If NbDayToKeep = Integer.MaxValue OrElse FileModifyDate.AddDays(NbDayToKeep) >= New Date(Now.Year, Now.Month, Now.Day) Then

                oGrid.DataTable.Rows.Add(1)

                LastLine = LastLine + 1

                With oGrid.DataTable

                    .SetValue("ImportId", LastLine, pImportId)
                    .SetValue("Statut", LastLine, IIf(pIsErrOpen, "O", "C"))

                    ' Dates not after 1 January 2000, such as the default Date value, leave the
                    ' Date cell empty.
                    If FileModifyDate > New Date(2000, 1, 1) Then .SetValue("Date", LastLine, FileModifyDate)

                    .SetValue("FileName", LastLine, File.Name)

                    ' Nothing covers both a missing and an unreadable description, both shown as
                    ' type N with the same message.
                    If ex Is Nothing Then

                        .SetValue("ErreurType", LastLine, "N")
                        .SetValue("Erreur", LastLine, "Fichier d'erreur absent ou corrompu")

                    Else

                        ' The exception type of the stored error chooses the code shown through
                        ' the ErreurType list.
                        If TypeOf ex Is ExceptionSBO Then
                            .SetValue("ErreurType", LastLine, "SBO")
                        ElseIf TypeOf ex Is ExceptionPrestataire Then
                            .SetValue("ErreurType", LastLine, "PRE")
                        Else
                            .SetValue("ErreurType", LastLine, "SYS")
                        End If

                        .SetValue("Erreur", LastLine, ex.Message)

                    End If

                End With

            End If

        Next

        ' The data table is sorted on Date, newest first, after each import's rows are added, so
        ' the grid shows the latest errors at the top.
        oGrid.Columns.Item("Date").TitleObject.Sortable = True
        oGrid.Columns.Item("Date").TitleObject.Sort(SAPbouiCOM.BoGridSortType.gst_Descending)

    End Sub

    ''' <summary>
    ''' Meant to be called repeatedly; it calls Show(True) only when auto-refresh is Y, the interval
    ''' has passed and no modal form is active. With Interval 15 and LastScan at 10:00, a call at
    ''' 10:10 does nothing and one at 10:16 refills the grid, which moves LastScan to 10:16.
    ''' </summary>
    Public Shared Sub ExecRefresh()

        Try

            ' Interval is stored as typed text; a non-numeric value makes CInt throw, and the
            ' error is only reported on the status bar.
            Dim Interval As Integer = CInt(LocalGetSetting("B1-EDI", "FrmErr", "Interval", 15))

            ' The refresh is skipped while a modal form is active, so the form is never opened
            ' over a modal dialog.
            If LocalGetSetting("B1-EDI", "FrmErr", "AutoRefr", "N") = "Y" AndAlso LastScan.AddMinutes(Interval) < Now AndAlso Not SBOforms.ActiveForm.Modal Then

                Show(True)

            End If

        Catch ex As Exception

            SBOTools.SetStatusBarMessage("B1-EDI : frmErrors.ExecRefresh : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", (SAPbouiCOM.BoMessageTime.bmt_Long), True)

        End Try

    End Sub


End Class
