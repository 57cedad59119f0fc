' Starts the EDI add-on inside SAP Business One and then serves the client's events. Main shows a
' splash form, connects the UI and DI APIs, checks the installation and the companion import
' database, builds the menus and installs the event filter. The module fields SBOapp, SBOcomp and
' SBOforms are copied from SBOTools only after Connect succeeds, and every later handler relies on
' them. The handlers route events by matching rows of the EDI parameters table to
' clsFormatTypeDefinition.FileTypes entries by FormatID. Export rows are matched to document
' definitions by object type and form type. A startup failure ends the process, while a failure
' inside a handler is only reported on the status bar.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.Object
Imports System.Environment
Imports System.Diagnostics
Imports B1_EDI_Tools.modB1EDI
Imports B1_EDI_Tools.modDefinitionFichier
Imports B1_EDI_FileFormat
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_Waiter
Imports IXVINOR_ClassLib
Module modB1EDI_Addon

    ''' <summary>
    ''' Serves as the key passed to LoadSettings and as the caption of the add-on's popup menu.
    ''' </summary>
    Public Const AppName As String = "B1-EDI"
    ''' <summary>
    ''' Because this field is WithEvents, the Handles clauses below only receive events once Main
    ''' assigns it from SBOTools.
    ''' </summary>
    Public WithEvents SBOapp As SAPbouiCOM.Application
    Public SBOcomp As SAPbobsCOM.Company
    Public SBOforms As SAPbouiCOM.Forms
    Public AppPath As String
    ''' <summary>
    ''' Gap in pixels between the bottom of the splash form and the bottom of the primary screen's
    ''' working area.
    ''' </summary>
    Public Const SplashBottomGap As Integer = 30
    Public fSplash As frmMessageBulle
    Public SBOTools As New SBOTools
    Public ListParDefaut As New ArrayList
    Public Licensed As Boolean = False
    Public options As String = ""

    ''' <summary>
    ''' The startup order matters: connect, then store the handles, then check the install, load
    ''' settings, check the import database, build the menus and apply the filter.
    ''' </summary>
    Public Sub Main()
        Try
            fSplash = New frmMessageBulle
            ' The load handler is called directly with Nothing arguments so the form is prepared
            ' before its opacity and position are set.
            fSplash.frmMessageBulle_Load(Nothing, Nothing)
            fSplash.OpaciteNominale = 128
            fSplash.SetOpacite(0)
            fSplash.SetInfos("Initialisation de B1-EDI..." & vbCrLf & "Préparation de la connexion...")
            fSplash.Top = Screen.PrimaryScreen.WorkingArea.Height - fSplash.Height - SplashBottomGap
            ' The form starts 200 px left of centre, and the next line gives BackGround_Move the
            ' centred position. For example, a 1920 px working area and a 400 px form give Left =
            ' (1920-400)/2-200 = 560, with a target of 760.
            fSplash.Left = (Screen.PrimaryScreen.WorkingArea.Width - fSplash.Width) / 2 - 200
            fSplash.BackGround_Move((Screen.PrimaryScreen.WorkingArea.Width - fSplash.Width) / 2, Screen.PrimaryScreen.WorkingArea.Height - fSplash.Height - SplashBottomGap, frmMessageBulle.DefaultSpeed)
            fSplash.GoUp()
            fSplash.Show()
            Dim i As Integer
            ' 91 passes of 10 ms pump messages for about 0.9 s, so the splash can draw before the
            ' blocking connection calls.
            For i = 0 To 90
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(10)
            Next
            ' The trailing backslash lets callers append a file name directly.
            AppPath = System.Windows.Forms.Application.StartupPath & "\"

            fSplash.SetInfos("Initialisation de B1-EDI..." & vbCrLf & "Connexion UI API && DI API en cours...")
            ' Argument 0 is the executable, so argument 1 is the connection string the client
            ' passes when it launches the add-on.
            If System.Environment.GetCommandLineArgs.Length > 1 Then
                If Not IXVINOR_SBOClass.SBOTools.Connect(System.Environment.GetCommandLineArgs.GetValue(1).ToString, False, False) Then
                    Dim strErrConnect As String = "Erreur à la connexion : "
                    ' With no company object, the error text comes from SBOTools' last error
                    ' number and string. Otherwise it uses the DI API description plus the server
                    ' and login details.
                    If SBOcomp Is Nothing Then
                        strErrConnect &= "(Erreur n°" & IXVINOR_SBOClass.SBOTools.LastErrorNum.ToString() & ") " & IXVINOR_SBOClass.SBOTools.LastErrorString

                    Else
                        strErrConnect &= SBOcomp.GetLastErrorDescription & vbCrLf & "(serveur=" & SBOcomp.Server & ", authwin=" & SBOcomp.UseTrusted.ToString & ", login=" & SBOcomp.DbUserName & ", login sbo=" & SBOcomp.UserName & ")"
                    End If
                    ' The add-on ends because nothing can run without both connections.
                    MsgBox(strErrConnect, MsgBoxStyle.Critical)
                    End
                End If
            Else
                ' Without a command-line argument, a built-in connection string is used, and
                ' failures are reported the same way.
                If Not IXVINOR_SBOClass.SBOTools.Connect("0030002C0030002C00530041005000420044005F00440061007400650076002C0050004C006F006D0056004900490056", False, False) Then
                    Dim strErrConnect As String = "Erreur à la connexion : "
                    If SBOcomp Is Nothing Then
                        strErrConnect &= "(Erreur n°" & IXVINOR_SBOClass.SBOTools.LastErrorNum.ToString() & ") " & IXVINOR_SBOClass.SBOTools.LastErrorString

                    Else
                        strErrConnect &= SBOcomp.GetLastErrorDescription & vbCrLf & "(serveur=" & SBOcomp.Server & ", authwin=" & SBOcomp.UseTrusted.ToString & ", login=" & SBOcomp.DbUserName & ", login sbo=" & SBOcomp.UserName & ")"
                    End If
                    MsgBox(strErrConnect, MsgBoxStyle.Critical)
                    End
                End If
            End If
            ' Assigning the WithEvents field here is what attaches the Handles methods of this
            ' module to the UI application.
            SBOapp = IXVINOR_SBOClass.SBOTools.SBOapp
            SBOcomp = IXVINOR_SBOClass.SBOTools.SBOcomp
            ' This flag selects the HANA or SQL Server SQL dialect in the queries below and in the
            ' file format code.
            clsFileFormatType.IsB1HVersion = (SBOcomp.DbServerType = SAPbobsCOM.BoDataServerTypes.dst_HANADB)
            SBOforms = IXVINOR_SBOClass.SBOTools.SBOforms
            IXVINOR_SBOClass.SBOTools.SaveSettings("")

            fSplash.SetInfos("Initialisation de B1-EDI..." & vbCrLf & "Initialisation ...")
            ' The table and field checks run only when the logged-in user is manager.
            If SBOcomp.UserName.ToLower = "manager" Then
                CheckInstall()
            End If
            IXVINOR_SBOClass.SBOTools.LoadSettings(AppName)

            ' The companion import database is checked only when the reported company Version is
            ' at least 1000000.
            If SBOcomp.Version >= 1000000 Then
                Try
                    Dim strSQL As String = ""
                    If clsFileFormatType.IsB1HVersion Then
                        ' On HANA, the database is looked up as a schema. Quotes in the company
                        ' name are doubled, so AB'C becomes 'AB''C_B1EDIImport'.
                        strSQL = "SELECT SCHEMA_NAME FROM SCHEMAS WHERE SCHEMA_NAME = '" & _
                            Replace(SBOcomp.CompanyDB, "'", "''") & "_B1EDIImport'"
                    Else
                        ' On SQL Server, sysdatabases is searched with the name matching either
                        ' bare or wrapped in brackets.
                        strSQL = "Select name FROM master.dbo.sysdatabases WHERE ( '[' + name + ']' = '" & _
                            Replace(SBOcomp.CompanyDB, "'", "''") & "_B1EDIImport' OR name = '" & Replace(SBOcomp.CompanyDB, "'", "''") & "_B1EDIImport' )"
                    End If
                    Dim oRecordSet As SAPbobsCOM.Recordset
                    oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    oRecordSet.DoQuery(strSQL)
                    ' The test read runs only when the companion database exists; otherwise
                    ' startup continues silently.
                    If Not oRecordSet.EoF Then
                        'test connexion requete :
                        Try
                            ' For company DB SBODEMO this builds
                            ' "SBODEMO_B1EDIImport".."Import_Entete", which SQL Server resolves
                            ' through the default schema. On HANA the ".." becomes "." to give
                            ' schema.table.
                            strSQL = "select top 1 ""EntryB1EDI"" from """ & SBOcomp.CompanyDB & "_B1EDIImport""..""Import_Entete"""
                            If clsFileFormatType.IsB1HVersion Then 'correctif pour HANA
                                strSQL = strSQL.Replace("..", ".")
                            End If
                            AddLog("Requête de test de connexion : " & strSQL, 6)
                            oRecordSet.DoQuery(strSQL)
                        Catch ex As Exception
                            SBOapp.MessageBox("Requête de test de connexion : " & strSQL & vbCrLf & ex.Message & vbCrLf & "Merci de créer dans la base " & SBOcomp.CompanyDB & "_B1EDIImport les utilisateurs :" & vbCrLf & "SAPB1_DB_USER_" & SBOcomp.CompanyDB & " et SAPB1_DB_USER_" & SBOcomp.CompanyDB & "_RO", 1, "Ok", "", "")
                            ' The rethrow is caught by the outer Catch below, which shows a second
                            ' message and lets startup carry on. Missing database users therefore
                            ' do not stop the add-on.
                            Throw New Exception("Merci de créer dans la base " & SBOcomp.CompanyDB & "_B1EDIImport les utilisateurs :" & vbCrLf & "SAPB1_DB_USER_" & SBOcomp.CompanyDB & " et SAPB1_DB_USER_" & SBOcomp.CompanyDB & "_RO")
                        End Try
                    End If
                Catch ex As Exception
                    SBOapp.MessageBox("Erreur lors de la vérification de l'existance de la base " & SBOcomp.CompanyDB & "_B1EDIImport : " & vbCrLf & ex.Message, 1, "Ok", "", "")
                End Try
            End If


            ' Reads the EDI parameters table, so it must run after the DI connection is set up.
            InitMenu()


            frmStart.TimerWatchDog.Enabled = True

            fSplash.SetInfos("B1-EDI initialisé.")
            ' Moves the splash past the right edge of the screen before it is dismissed.
            fSplash.BackGround_Move(Screen.PrimaryScreen.WorkingArea.Width + 5, Screen.PrimaryScreen.WorkingArea.Height - fSplash.Height - SplashBottomGap, frmMessageBulle.DefaultSpeed)
            fSplash.GoAway()

            ' Runs last. A missing or bad filter file ends the process through Fatal.
            ApplyFilterOnApplication()


            IXVINOR_SBOClass.SBOTools.StatusBarSetText("B1-EDI initialisé", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
            ' Later XML exports and imports through the company object use import/export mode.
            SBOcomp.XmlExportType = BoXmlExportTypes.xet_ExportImportMode

        Catch ex As Exception
            ' Any startup error not handled above ends the process after the message box.
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End
        End Try
    End Sub
#Region "Init"
    '-----------------------------------------------
    'Applique les filtres d'entrée sur l'application
    '-----------------------------------------------

#Region "Proc Fonctions Diverses"

    Private Sub ApplyFilterOnApplication()
        Try
            LoadFilters()
        Catch ex As Exception
            Fatal(ex.message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads FORMEVENTS.txt from the startup folder. A line starting with "Events" opens a new
    ''' filter, whose event type is the text from its second space onward, converted to
    ''' BoEventTypes. Each following line starting with "&gt;" adds the rest of that line as a form
    ''' type to that filter. Other lines, and "&gt;" lines before the first "Events" line, are
    ''' ignored. For example, "Events X 16" followed by "&gt;139" registers type 16 for form 139.
    ''' </summary>
    Public Sub LoadFilters()
        Dim EventFilters As SAPbouiCOM.EventFilters
        EventFilters = New SAPbouiCOM.EventFilters()

        Dim EventFilter As SAPbouiCOM.EventFilter = Nothing
        Dim sr As StreamReader = New StreamReader(System.Windows.Forms.Application.StartupPath & "\FORMEVENTS.txt")
        Dim strLine, strArgs As String
        Do While (Not sr.EndOfStream)
            strLine = sr.ReadLine
            If strLine.StartsWith("Events") Then
                strArgs = strLine.Substring(strLine.IndexOf(" ") + 1)
                EventFilter = EventFilters.Add(CType(strArgs.Substring(strArgs.IndexOf(" ")), SAPbouiCOM.BoEventTypes))
            ElseIf (Not EventFilter Is Nothing) AndAlso strLine.StartsWith(">") Then
                EventFilter.AddEx(strLine.Substring(strLine.IndexOf(">") + 1))
            End If
        Loop
        ' Replaces the application's event filter, so only the listed event and form pairs reach
        ' the handlers of this module.
        SBOapp.SetFilter(EventFilters)
        sr.Close()
    End Sub

    ''' <summary>
    ''' End stops the process at once, so nothing after a Fatal call runs.
    ''' </summary>
    Public Sub Fatal(ByVal pStr As String)
        SBOapp.StatusBar.SetText("B1-EDI - ERREUR FATALE : " & pStr, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End
    End Sub
    '---------------------------------------------------------------------------
    'Verifie si toutes les procedure stockes / table / champs / etc.. sont crees
    '---------------------------------------------------------------------------
    Public Sub CheckInstall()
        Try
            Dim myform As SAPbouiCOM.Form
            ' Twelve spinner frames that are shown in turn while the code waits.
            Dim waiter() As String = {"[|  ]", "[/  ]", "[-  ]", "[\  ]", "[ | ]", "[ / ]", "[ - ]", "[ \ ]", "[  |]", "[  /]", "[  -]", "[  \]"}
            Dim k As Integer = 0
            ' While this stays False, only the two Init calls run and metadata refresh is simply
            ' switched back on.
            Dim forceInit As Boolean = False ' forcer a True pour forcer la creation

            ' Auto-refresh is kept off while the shared SQL objects and log table are created,
            ' then turned on again in both branches.
            SBOapp.MetadataAutoRefresh = False
            If Not IXVINOR_SBOClass.SBOTools.InitIXVINOR_SBOTSQL Then
                Throw New Exception("InitIXVINOR_SBOTSQL : " & IXVINOR_SBOClass.SBOTools.SBOcomp.GetLastErrorDescription)
            End If
            If Not IXVINOR_SBOClass.SBOTools.InitLogTable Then
                Throw New Exception("InitLogTable : " & IXVINOR_SBOClass.SBOTools.SBOcomp.GetLastErrorDescription)
            End If

            If forceInit Then
                ' A fixed form placed far off screen acts as a marker. The loop below polls every
                ' 250 ms until the client has closed it, which happens when the user accepts
                ' closing all windows.
                myform = SBOforms.Add("frmTemoin", SAPbouiCOM.BoFormTypes.ft_Fixed, -1)
                myform.Top = 8000
                myform.Left = 8000
                SBOapp.MetadataAutoRefresh = True
                While IXVINOR_SBOClass.SBOTools.FormExists("frmTemoin")
                    k += 1
                    ' Wraps back to frame 0 after frame 11. k is incremented first, so the first
                    ' frame shown is index 1.
                    If k > waiter.Length - 1 Then
                        k = 0
                    End If
                    SBOapp.StatusBar.SetText("B1-EDI : Initialisation de la base... cliquez sur 'Oui' quand SAP vous demandera la fermeture de toutes les fenêtres... " & waiter(k), SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Warning)
                    System.Threading.Thread.Sleep(250)
                End While
                SBOapp.StatusBar.SetText("B1-EDI : Installation terminée.", BoMessageTime.bmt_Short, BoStatusBarMessageType.smt_Success)
                SBOapp.MessageBox("L'installation de B1-EDI s'est terminée avec succes.", 1, "Ok", "", "")
            Else
                SBOapp.MetadataAutoRefresh = True
            End If
        Catch ex As Exception
            Fatal(ex.Message)
        End Try
    End Sub

    '------------------------------
    'Initialise tout ce qui concerne les menus
    'add/supression/modification...
    '------------------------------
    Public Sub InitMenu()
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' For each parameter row, every file type whose FormatID matches the row's U_FileType
        ' builds its own menus. Several rows of one type call InitMenus several times.
        oRecordSet.DoQuery("SELECT * FROM ""@IXVINOR_EDI_PARAMS""")

        While Not oRecordSet.EoF
            For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                If typeFile.FormatID = oRecordSet.Fields.Item("U_FileType").Value.ToString Then
                    typeFile.InitMenus(SBOapp)
                End If
            Next
            oRecordSet.MoveNext()
        End While

        ' Each menu is removed before it is added, so running this again does not fail on an
        ' existing UID.
        If SBOapp.Menus.Exists("IXVINOR_B_EDIADM") Then
            SBOapp.Menus.RemoveEx("IXVINOR_B_EDIADM")
        End If
        ' The add-on popup is added at position 4 under the existing menu with UID 43523.
        SBOapp.Menus.Item("43523").SubMenus.Add("IXVINOR_B_EDIADM", AppName, BoMenuType.mt_POPUP, 4)

        If SBOapp.Menus.Exists("IXVINOR_EDI_ERRORS") Then
            SBOapp.Menus.RemoveEx("IXVINOR_EDI_ERRORS")
        End If
        ' The error menu and its refresh timer are enabled only if some import row (U_Type 'I')
        ' has a non-empty U_ErrDir. The cast to NVARCHAR lets COALESCE and the comparison work on
        ' long text columns.
        oRecordSet.DoQuery("SELECT 1 FROM ""@IXVINOR_EDI_PARAMS"" WHERE ""U_Type"" = 'I' AND COALESCE(CAST(""U_ErrDir"" AS NVARCHAR(4000)), '') <> '' ")
        If Not oRecordSet.EoF Then
            SBOapp.Menus.Item("IXVINOR_B_EDIADM").SubMenus.Add("IXVINOR_EDI_ERRORS", "Gestion des erreurs", BoMenuType.mt_STRING, 3)
            frmStart.RefrTimer.Enabled = True
        End If

        If SBOapp.Menus.Exists("IXVINOR_B_EDIINS") Then
            SBOapp.Menus.RemoveEx("IXVINOR_B_EDIINS")
        End If
        ' The Installation entry is always added, whatever the parameters contain.
        SBOapp.Menus.Item("IXVINOR_B_EDIADM").SubMenus.Add("IXVINOR_B_EDIINS", "Installation", BoMenuType.mt_STRING, 3)

    End Sub

    '-------------------------------
    'Quitte proprement l'application
    '-------------------------------
    Public Sub DoQuit()
        ' Pumps messages for about 0.9 s so pending UI work can finish before End stops the
        ' process.
        Dim z As Integer
        For z = 0 To 90
            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Next
        End
    End Sub

    ''' <summary>
    ''' Maps each export row's Code (U_Type 'E') to the objtype of its document definition, skipping
    ''' rows whose objtype is Nothing. Definitions are reloaded on every call, and Hashtable.Add
    ''' throws if a Code appears twice.
    ''' </summary>
    Private Function GetExports() As Hashtable
        Dim Exports As New Hashtable
        clsDocTypeDefinition.LoadDocDefinition()
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery("SELECT * FROM ""@IXVINOR_EDI_PARAMS"" WHERE ""U_Type"" = 'E'")
        While Not oRecordSet.EoF
            Dim objType As String = clsDocTypeDefinition.DocList((oRecordSet.Fields.Item("U_Objtype").Value.ToString)).objtype
            If Not objType Is Nothing Then
                Exports.Add(oRecordSet.Fields.Item("Code").Value.ToString, objType)
            End If
            oRecordSet.MoveNext()
        End While
        Return Exports
    End Function

    ''' <summary>
    ''' Before the action, every file type matching the export's U_FileType runs ControlSaisies on
    ''' the form, and any False cancels the event through pbubbleEvent. After the action, only the
    ''' first matching file type runs, because of the Exit Sub.
    ''' </summary>
    Private Sub CheckExport(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByVal export As String, ByRef pbubbleEvent As Boolean)
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery("SELECT * FROM ""@IXVINOR_EDI_PARAMS"" WHERE ""Code"" = '" & Replace(export, "'", "''") & "'")
        If BusinessObjectInfo.BeforeAction Then
            If Not oRecordSet.EoF Then
                Dim typeFileStr As String = oRecordSet.Fields.Item("U_FileType").Value.ToString
                For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                    If typeFile.FormatID = typeFileStr Then
                        If Not typeFile.ControlSaisies(BusinessObjectInfo.FormUID, SBOapp, SBOcomp) Then
                            pbubbleEvent = False
                        End If
                    End If
                Next
            End If
        Else
            Dim docXMLstr As XmlDocument = New XmlDocument
            Dim DocEntry As String

            ' ObjectKey is XML such as <DocumentParams><DocEntry>123</DocEntry></DocumentParams>,
            ' which gives DocEntry "123".
            docXMLstr.InnerXml = BusinessObjectInfo.ObjectKey
            DocEntry = docXMLstr.SelectSingleNode("//DocumentParams//DocEntry").InnerText

            If Not oRecordSet.EoF Then
                Dim typeFileStr As String = oRecordSet.Fields.Item("U_FileType").Value.ToString
                For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                    If typeFile.FormatID = typeFileStr Then
                        ' A failed control only warns the user. The document is already saved, and
                        ' the after-actions still run.
                        If Not typeFile.Controls(SBOcomp, BusinessObjectInfo.Type, DocEntry, Nothing) Then
                            SBOapp.MessageBox("Contrôle EDI : Ce document ne pourra pas être exporté : " & typeFile.LastErrorString, 1, "Ok", "", "")
                        End If
                        Dim Chrono As New IXVINOR_ClassLib.clsChrono(True, True)
                        ' Return codes: -1 shows an error, 0 shows nothing, and any other value
                        ' reports that a treatment ran. LastErrorString supplies the detail in
                        ' both message cases.
                        Select Case typeFile.DoAfterActions(SBOcomp, BusinessObjectInfo, DocEntry)
                            Case -1
                                'ERR
                                SBOapp.MessageBox("Erreur du post traitement EDI : " & typeFile.LastErrorString, 1, "Ok", "", "")
                            Case 0
                                'RIEN
                            Case Else
                                'OK
                                SBOapp.MessageBox("Un traitement EDI s'est éxécuté : " & typeFile.LastErrorString, 1, "Ok", "", "")
                        End Select
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' For each export whose object type and form type match the form being loaded or resized, its
    ''' file types are examined. A file type with an empty formType list makes the code skip that
    ''' export. The first one with ShowButtonTreatment places the EDI button, and no further exports
    ''' are checked.
    ''' </summary>
    Private Sub AddExportButton(ByVal pevent As SAPbouiCOM.ItemEvent, ByVal pformuid As String)
        Try

            Dim Exports = GetExports()
            For Each export As String In Exports.Keys
                Dim skipExport As Boolean = False
                For Each typeDoc As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                    If typeDoc.FormType = pevent.FormTypeEx AndAlso typeDoc.ObjType = Exports(export) Then
                        Dim ShowTreatment As Boolean
                        Dim oRecordSet As SAPbobsCOM.Recordset
                        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        oRecordSet.DoQuery("SELECT * FROM ""@IXVINOR_EDI_PARAMS"" WHERE ""Code"" = '" & Replace(export, "'", "''") & "'")
                        For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                            If typeFile.FormatID = oRecordSet.Fields.Item("U_FileType").Value.ToString Then
                                If typeFile.formType.Count = 0 Then
                                    skipExport = True
                                    Exit For
                                End If
                                If typeFile.ShowButtonTreatment Then
                                    ShowTreatment = True
                                End If
                            End If
                        Next
                        If skipExport Then
                            Exit For
                        End If
                        If ShowTreatment Then
                            ' Item throws when the button is missing, so the Catch creates it
                            ' once. Later resize events only move it.
                            Dim items As SAPbouiCOM.Items = SBOforms.Item(pformuid).Items
                            Dim b1item As SAPbouiCOM.Item
                            Try
                                b1item = items.Item("IXVINOR_EDI")
                            Catch ex As Exception
                                b1item = items.Add("IXVINOR_EDI", BoFormItemTypes.it_BUTTON)
                            End Try

                            ' The button is placed relative to item "1". For example, item 1 at
                            ' Left 5 and Width 65 gives a button at Left 155 with Width 165, on
                            ' the same row and at the same height.
                            b1item.Left = items.Item("1").Left + 150
                            b1item.Top = items.Item("1").Top
                            b1item.Width = items.Item("1").Width + 100
                            b1item.Height = items.Item("1").Height
                            Dim b1bouton As SAPbouiCOM.Button = b1item.Specific
                            b1bouton.Caption = "Traitements EDI"
                            Exit Sub
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("B1-EDI:" & ex.Message & " ; StackTrace : " & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Works only on a saved document in OK mode and reads DocNum from item "8". Each matching
    ''' export's optional U_SqlComp condition must hold for that document. The first file type whose
    ''' ShowEDITools returns True ends the search; if none does, the user is told there is no
    ''' treatment.
    ''' </summary>
    Private Sub ShowFrmEDI(ByVal pformuid As String)
        Dim docform As SAPbouiCOM.Form
        Dim DocNum As String
        Dim cExports As Hashtable
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oRecordSet2 As SAPbobsCOM.Recordset

        Try
            docform = SBOapp.Forms.Item(pformuid)
            If docform.Mode <> BoFormMode.fm_OK_MODE Then
                SBOapp.MessageBox("Le document doit être sauvegarder afin de procéder aux traitements EDI", 1, "Ok", "", "")
                Exit Sub
            End If
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            DocNum = docform.Items.Item("8").Specific.String
            cExports = GetExports()
            For Each Export As String In cExports.Keys
                For Each typeDoc As clsDocTypeDefinition In clsDocTypeDefinition.DocList.Values
                    If typeDoc.FormType = docform.TypeEx AndAlso typeDoc.ObjType = cExports(Export) Then
                        oRecordSet.DoQuery("SELECT * FROM ""@IXVINOR_EDI_PARAMS"" WHERE ""Code"" = '" & Replace(Export, "'", "''") & "'")
                        If Not oRecordSet.EoF Then
                            If oRecordSet.Fields.Item("U_SqlComp").Value <> "" Then
                                ' With TableName "INV" and U_SqlComp "CardCode = 'C1'", this
                                ' queries OINV by DocNum AND (CardCode = 'C1'). No row skips this
                                ' document definition.
                                oRecordSet2.DoQuery("SELECT 1 FROM O" & typeDoc.TableName & " WHERE ""DocNum"" = '" & Replace(DocNum, "'", "''") & "' AND (" & oRecordSet.Fields.Item("U_SqlComp").Value.ToString & ")")
                                If oRecordSet2.EoF Then
                                    Continue For
                                End If
                            End If
                            For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                                If typeFile.FormatID = oRecordSet.Fields.Item("U_FileType").Value.ToString Then
                                    If typeFile.ShowEDITools(typeDoc, DocNum, SBOapp, SBOcomp) Then
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            Next
            SBOapp.MessageBox("Ce document n'a pas de de traitement EDI associés.", 1, "Ok", "", "")
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("B1-EDI:" & ex.Message & " ; StackTrace : " & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles every after-action data event, but before-action events only when they are ADD. Only
    ''' the first export whose object type equals the event's Type is passed to CheckExport.
    ''' </summary>
    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        Try
            Dim Exports = GetExports()
            If Not BusinessObjectInfo.BeforeAction OrElse BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_ADD Then
                For Each export As String In Exports.Keys
                    If Exports.Item(export) = BusinessObjectInfo.Type Then
                        CheckExport(BusinessObjectInfo, export, BubbleEvent)
                        Exit Sub
                    End If
                Next
            End If
            Exit Sub
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("B1-EDI : SBOapp_FormDataEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub


#End Region

#Region "Menu"

    ''' <summary>
    ''' The errors menu opens the error form first. Each parameter row's matching file types then
    ''' get the menu event, and a True return ends the handling, including the Installation check
    ''' below.
    ''' </summary>
    Public Sub MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean) Handles SBOapp.MenuEvent
        Try

            If pEvent.BeforeAction = False AndAlso pEvent.MenuUID = "IXVINOR_EDI_ERRORS" Then
                frmErrors.Show(False)
            End If

            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Try

                oRecordSet.DoQuery("SELECT * FROM ""@IXVINOR_EDI_PARAMS""")

                While Not oRecordSet.EoF
                    For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                        If typeFile.FormatID = oRecordSet.Fields.Item("U_FileType").Value.ToString Then
                            If typeFile.menuEvents(pEvent, BubbleEvent, SBOapp, SBOcomp) Then
                                Exit Sub
                            End If
                        End If
                    Next
                    oRecordSet.MoveNext()
                End While
            Finally
                ' The recordset is released on every path: handled above, normal and error.
                If System.Runtime.InteropServices.Marshal.IsComObject(oRecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordSet)
            End Try
            If pEvent.BeforeAction = False Then
                If pEvent.MenuUID = "IXVINOR_B_EDIINS" Then
                    ' MessageBox returns 1 for the first button, "Oui".
                    If SBOapp.MessageBox("Voulez-vous effectuer les installations dédiées à B1-EDI ? " + vbCrLf + "Cela risque de créer des ""zones"" ou des ""tables"" dans SAP qui vont vous faire perdre toutes les saisies encours.", 2, "Oui", "Non", "") = 1 Then
                        Dim waiterObj As New clsWaiter
                        Try
                            waiterObj.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
                            ' This is the library's CheckInstall, taking the company object, not
                            ' the local CheckInstall in this module.
                            B1_EDI_Tools.modB1EDI.CheckInstall(SBOcomp, Nothing)
                            ' The wait window is closed on both paths. The rethrown error reaches
                            ' the outer Catch and is shown on the status bar.
                            waiterObj.Close()
                        Catch exp As Exception
                            waiterObj.Close()
                            Throw exp
                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("B1-EDI : MenuEvent : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)

        End Try
    End Sub

#End Region

#Region "Events"


    ''' <summary>
    ''' A company change, server termination or client shutdown ends the add-on through DoQuit.
    ''' </summary>
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOapp.AppEvent
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged,
            SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition,
            SAPbouiCOM.BoAppEventTypes.aet_ShutDown
                DoQuit()
        End Select
    End Sub

    ''' <summary>
    ''' Each item event is passed in turn to the selection-form helper, the licence form, the error
    ''' form, the EDI button logic and then the file types. A file type that returns True stops the
    ''' rest.
    ''' </summary>
    Private Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBOapp.ItemEvent
        Try

            IXVINOR_SBOClass.frmSelect.ItemEvents(pFormUID, pEvent, pBubbleEvent)
            If pEvent.FormTypeEx = "IXVINOR_Licence" Then  ' catch les events du formulaire de license
                LicenseLib.FrmLicense_ItemEvent(pFormUID, pEvent, pBubbleEvent)
            End If
            If pEvent.FormTypeEx = "IXVINOR_EDI_ERROR" Then
                frmErrors.ItemEvent(pFormUID, pEvent, pBubbleEvent)
            End If

            ' The button is added only after the action, once the form is loaded or resized, and a
            ' press is handled after the click has been processed.
            If Not pEvent.BeforeAction Then
                Select Case pEvent.EventType
                    Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD, SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                        AddExportButton(pEvent, pFormUID)
                    Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                        If pEvent.ItemUID = "IXVINOR_EDI" Then
                            ShowFrmEDI(pFormUID)
                        End If
                End Select
            End If

            For Each typeFile As clsFileFormatType In clsFormatTypeDefinition.FileTypes
                ' Only file types whose formType list contains this form type receive the event.
                If typeFile.formType.Contains(pEvent.FormTypeEx) Then
                    If typeFile.ItemEvents(pEvent, pBubbleEvent, SBOapp, SBOcomp) Then
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As Exception
            SBOapp.SetStatusBarMessage("B1-EDI : ItemEvent(Form=" & pEvent.FormUID & ",Item=" & pEvent.ItemUID & ") : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

#End Region
#End Region
End Module
