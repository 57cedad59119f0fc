' Stand-in for SAP Business One's client and its UI API (SAPbouiCOM), which can't be had here: an
' in-memory client that reads the user's actions from standard input, one a line, runs each on the
' add-on's UI thread, and prints what the client would show ([status], [message], [cancelled] and
' what "show" prints). Only the members that the add-on and its libraries call are here.
Imports System.Threading

Namespace SAPbouiCOM

    ''' <summary>
    ''' Application is the hub: it owns the forms, menus and status bar, raises ItemEvent,
    ''' MenuEvent, FormDataEvent and AppEvent to the add-on, and prints what the add-on shows. Forms
    ''' hold Items, whose Specific objects or bound UserDataSources carry their values, and grids
    ''' read a DataTable's rows through their sort column and selection. Item, menu and data events
    ''' pass only the filter set by SetFilter, and each comes as a before event and then, unless the
    ''' add-on clears BubbleEvent, an after event.
    ''' </summary>
    Public Enum BoEventTypes
        et_ALL_EVENTS = 0
        et_ITEM_PRESSED = 1
        et_KEY_DOWN = 2
        et_GOT_FOCUS = 3
        et_LOST_FOCUS = 4
        et_COMBO_SELECT = 5
        et_CLICK = 6
        et_DOUBLE_CLICK = 7
        et_VALIDATE = 10
        et_FORM_LOAD = 16
        et_FORM_UNLOAD = 17
        et_FORM_ACTIVATE = 18
        et_FORM_DEACTIVATE = 19
        et_FORM_CLOSE = 20
        et_FORM_RESIZE = 21
        et_MENU_CLICK = 32
        et_FORM_DATA_ADD = 33
        et_FORM_DATA_UPDATE = 34
        et_FORM_DATA_DELETE = 35
        et_FORM_DATA_LOAD = 36
    End Enum

    Public Enum BoAppEventTypes
        aet_ShutDown = 64
        aet_CompanyChanged = 65
        aet_LanguageChanged = 66
        aet_ServerTerminition = 67
    End Enum

    Public Enum BoMessageTime
        bmt_Short = 5
        bmt_Medium = 20
        bmt_Long = 50
    End Enum

    Public Enum BoStatusBarMessageType
        smt_None = -1
        smt_Warning = 1
        smt_Error = 2
        smt_Success = 3
    End Enum

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
        fm_VIEW_MODE = 4
    End Enum

    Public Enum BoFormTypes
        ft_Sizable = 0
        ft_FixedNoTitle = 3
        ft_Fixed = 4
        ft_Floating = 6
    End Enum

    Public Enum BoMenuType
        mt_STRING = 1
        mt_POPUP = 2
        mt_SEPERATOR = 3
    End Enum

    Public Enum BoFormItemTypes
        it_BUTTON = 4
        it_STATIC = 8
        it_EDIT = 16
        it_COMBO_BOX = 113
        it_CHECK_BOX = 121
        it_GRID = 128
    End Enum

    Public Enum BoGridColumnType
        gct_EditText = 16
        gct_ComboBox = 113
        gct_CheckBox = 121
    End Enum

    Public Enum BoComboDisplayType
        cdt_Value = 0
        cdt_Description = 1
        cdt_both = 2
    End Enum

    Public Enum BoGridSortType
        gst_Ascending = 1
        gst_Descending = 2
    End Enum

    Public Enum BoOrderType
        ot_SelectionOrder = 0
        ot_RowOrder = 1
    End Enum

    Public Enum BoSearchKey
        psk_ByValue = 0
        psk_ByDescription = 1
        psk_Index = 2
    End Enum

    Public Class SboGuiApi

        Private App As Application

        ''' <summary>Connects to the running client. The connection string is passed on as it is; the
        ''' client fails when SBO_COMPANY_DB names no company file.</summary>
        Public Sub Connect(ByVal ConnectionString As String)
            Dim file As String = Environment.GetEnvironmentVariable("SBO_COMPANY_DB")
            If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then
                Throw New COMException("Connection - Could not find SAP Business One application running", -7201)
            End If
            App = New Application(New SAPbobsCOM.Company(file))
        End Sub

        ''' <summary>
        ''' ConnectionID is ignored: the one Application made by Connect is returned, and Nothing
        ''' before Connect has run.
        ''' </summary>
        Public Function GetApplication(Optional ByVal ConnectionID As Integer = -1) As Application
            Return App
        End Function

    End Class

    Public Class Company

        Private ReadOnly DI As SAPbobsCOM.Company

        Friend Sub New(ByVal pDI As SAPbobsCOM.Company)
            DI = pDI
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DI.CompanyDB
            End Get
        End Property

        Public Function GetDICompany() As Object
            Return DI
        End Function

    End Class

    Public Class Application

        Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event MenuEvent(ByRef pVal As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)

        Public ReadOnly Property Company As Company
        Public ReadOnly Property Forms As New Forms(Me)
        Public ReadOnly Property Menus As New Menus(Me)
        Public ReadOnly Property StatusBar As New StatusBar(Me)
        ''' <summary>
        ''' Only stored, and nothing here reads it, whereas in the real client it decides whether
        ''' metadata changes made through the DI API refresh the UI.
        ''' </summary>
        Public Property MetadataAutoRefresh As Boolean = True
        Friend ReadOnly AllMenus As New Dictionary(Of String, MenuItem)
        Private Filters As EventFilters
        Private ReadOnly Printed As New List(Of String)
        Private Mark As Integer
        Private ReadOnly Answers As New Queue(Of Integer)
        Private CurrentAction As String = ""
        Private ReadOnly UI As SynchronizationContext

        Friend Sub New(ByVal pDI As SAPbobsCOM.Company)
            Company = New Company(pDI)
            For Each uid As String In {"43520", "43521", "43522", "43523", "43524", "43525", "43526"}
                AllMenus(uid) = New MenuItem(Me, uid, "Menu " & uid)
            Next
            Forms.Open(New Form(Me, "169", "169") With {.Visible = True})
            UI = SynchronizationContext.Current
            ' The user's actions are read only when the add-on runs a WinForms UI thread.
            If TypeOf UI Is System.Windows.Forms.WindowsFormsSynchronizationContext Then
                Dim reader As New Thread(AddressOf ReadActions) With {.IsBackground = True}
                reader.Start()
            End If
        End Sub

#Region "Output"
        Friend Sub Print(ByVal pLine As String)
            pLine = pLine.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " ")
            SyncLock Printed
                Printed.Add(pLine)
                Console.Out.WriteLine(pLine)
                Console.Out.Flush()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Seconds and IsError are ignored and the text is only printed, where the client shows the
        ''' message in its status bar for the given time.
        ''' </summary>
        Public Sub SetStatusBarMessage(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Medium, Optional ByVal IsError As Boolean = True)
            Print("[status] " & Text)
        End Sub

        ''' <summary>Returns the button given by the latest "answer" action, else the default button.</summary>
        Public Function MessageBox(ByVal Text As String, Optional ByVal DefaultBtn As Integer = 1, Optional ByVal Btn1Caption As String = "Ok", Optional ByVal Btn2Caption As String = "", Optional ByVal Btn3Caption As String = "") As Integer
            ' One queued answer is used for each message box; with none queued the default button
            ' comes back at once, where the real client waits until the user chooses.
            Dim answer As Integer = If(Answers.Count > 0, Answers.Dequeue(), DefaultBtn)
            Print("[message] " & Text & " [" & String.Join("/", {Btn1Caption, Btn2Caption, Btn3Caption}.Where(Function(b) b <> "")) & "] -> " & answer)
            Return answer
        End Function
#End Region

#Region "Events"
        Public Sub SetFilter(ByVal oFilters As EventFilters)
            Filters = oFilters
        End Sub

        ''' <summary>Once a filter is set, only its event types, on its form types if it names any, pass.</summary>
        Private Function Passes(ByVal pType As BoEventTypes, ByVal pFormType As String) As Boolean
            If Filters Is Nothing Then Return True
            Return Filters.List.Any(Function(f) (f.EventType = pType OrElse f.EventType = BoEventTypes.et_ALL_EVENTS) AndAlso (f.FormTypes.Count = 0 OrElse f.FormTypes.Contains(pFormType)))
        End Function

        ''' <summary>Sends the before event, then, unless it is refused, does the action and sends the
        ''' after event. Returns False when the add-on refused it.</summary>
        Friend Function RaiseItem(ByVal pForm As Form, ByVal pType As BoEventTypes, Optional ByVal pItemUID As String = "", Optional ByVal pRow As Integer = -1, Optional ByVal pAction As Action = Nothing) As Boolean
            Dim bubble As Boolean = True
            ' ColUID is never filled, even for clicks on grid rows, and the after event always
            ' reports ActionSuccess as True, unlike the real client.
            Dim ev As New ItemEvent With {.FormUID = pForm.UniqueID, .FormTypeEx = pForm.TypeEx, .ItemUID = pItemUID, .Row = pRow, .EventType = pType, .BeforeAction = True}
            If Passes(pType, pForm.TypeEx) Then RaiseEvent ItemEvent(pForm.UniqueID, ev, bubble)
            If Not bubble Then
                Print("[cancelled] " & CurrentAction)
                Return False
            End If
            If pAction IsNot Nothing Then pAction()
            ev = New ItemEvent With {.FormUID = pForm.UniqueID, .FormTypeEx = pForm.TypeEx, .ItemUID = pItemUID, .Row = pRow, .EventType = pType, .BeforeAction = False, .ActionSuccess = True}
            If Passes(pType, pForm.TypeEx) Then RaiseEvent ItemEvent(pForm.UniqueID, ev, bubble)
            Return True
        End Function

        Private Sub RaiseMenu(ByVal pMenuUID As String)
            If Not AllMenus.ContainsKey(pMenuUID) Then Throw New COMException("Menu - Not found")
            Dim bubble As Boolean = True
            ' Menu events are filtered by the type of the active form, and the menu's own action
            ' is never carried out: after the events nothing else happens, unlike the real client.
            Dim pass As Boolean = Passes(BoEventTypes.et_MENU_CLICK, Forms.ActiveForm.TypeEx)
            If pass Then RaiseEvent MenuEvent(New MenuEvent With {.MenuUID = pMenuUID, .BeforeAction = True}, bubble)
            If Not bubble Then
                Print("[cancelled] " & CurrentAction)
            ElseIf pass Then
                RaiseEvent MenuEvent(New MenuEvent With {.MenuUID = pMenuUID, .BeforeAction = False}, bubble)
            End If
        End Sub

        Private Sub RaiseData(ByVal pForm As Form, ByVal pType As BoEventTypes, ByVal pObjType As String, ByVal pDocEntry As String)
            Dim bubble As Boolean = True
            Dim key As String = "<?xml version=""1.0"" encoding=""UTF-16"" ?><DocumentParams><DocEntry>" & pDocEntry & "</DocEntry></DocumentParams>"
            Dim pass As Boolean = Passes(pType, pForm.TypeEx)
            For Each before As Boolean In {True, False}
                Dim info As New BusinessObjectInfo With {.FormUID = pForm.UniqueID, .FormTypeEx = pForm.TypeEx, .Type = pObjType, .EventType = pType, .BeforeAction = before, .ActionSuccess = Not before, .ObjectKey = key}
                If pass Then RaiseEvent FormDataEvent(info, bubble)
                If Not bubble Then
                    Print("[cancelled] " & CurrentAction)
                    Exit Sub
                End If
                pForm.Mode = BoFormMode.fm_OK_MODE
            Next
            ' The saved document is shown: its number in field "8".
            Dim doc As Object = CType(Company.GetDICompany(), SAPbobsCOM.Company).GetBusinessObject(CInt(pObjType))
            If doc.GetByKey(CInt(pDocEntry)) AndAlso pForm.Items.List.Any(Function(i) i.UniqueID = "8") Then pForm.Items.Item("8").Text = doc.DocNum.ToString
        End Sub
#End Region

#Region "Actions"
        Private Sub ReadActions()
            Dim line As String = Console.In.ReadLine()
            While line IsNot Nothing
                Dim words() As String = line.Trim.Split(New Char() {" "c}, 2)
                If words(0) = "await" Then
                    Await(words(1))
                ElseIf words(0) = "wait" Then
                    Thread.Sleep(CInt(Double.Parse(words(1), Globalization.CultureInfo.InvariantCulture) * 1000))
                ElseIf words(0) <> "" Then
                    SyncLock Printed
                        Mark = Printed.Count
                    End SyncLock
                    UI.Send(AddressOf RunAction, line.Trim)
                End If
                line = Console.In.ReadLine()
            End While
            UI.Send(AddressOf RunAction, "quit")
        End Sub

        ''' <summary>Waits, at most 60 s, until a line printed since the previous action holds the text.</summary>
        Private Sub Await(ByVal pText As String)
            Dim limit As Date = Now.AddSeconds(60)
            While Now < limit
                SyncLock Printed
                    For i As Integer = Mark To Printed.Count - 1
                        If Printed(i).Contains(pText) Then
                            Mark = i + 1
                            Exit Sub
                        End If
                    Next
                End SyncLock
                Thread.Sleep(50)
            End While
            Print("[timeout] " & pText)
        End Sub

        Private Sub RunAction(ByVal pLine As Object)
            CurrentAction = pLine.ToString
            Dim a() As String = CurrentAction.Split(" "c)
            Try
                Select Case a(0)
                    Case "menu" : RaiseMenu(a(1))
                    Case "open" : OpenDocument(a(1), a(2))
                    Case "set" : Forms.Item(a(1)).Items.Item(a(2)).SetText(String.Join(" ", a.Skip(3)))
                    Case "press"
                        Dim item As Item = Forms.Item(a(1)).Items.Item(a(2))
                        RaiseItem(item.Form, BoEventTypes.et_ITEM_PRESSED, a(2), -1, AddressOf item.Press)
                    Case "click" : RaiseItem(Forms.Item(a(1)), BoEventTypes.et_CLICK, a(2), CInt(a(3)))
                    Case "dblclick" : RaiseItem(Forms.Item(a(1)), BoEventTypes.et_DOUBLE_CLICK, a(2), CInt(a(3)))
                    Case "resize" : RaiseItem(Forms.Item(a(1)), BoEventTypes.et_FORM_RESIZE)
                    Case "move"
                        Forms.Item(a(1)).Left = CInt(a(2))
                        Forms.Item(a(1)).Top = CInt(a(3))
                    Case "close" : Forms.Item(a(1)).Close()
                    Case "add" : RaiseData(Forms.Item(a(1)), BoEventTypes.et_FORM_DATA_ADD, a(2), a(3))
                    Case "update" : RaiseData(Forms.Item(a(1)), BoEventTypes.et_FORM_DATA_UPDATE, a(2), a(3))
                    Case "answer" : Answers.Enqueue(CInt(a(1)))
                    Case "show" : Forms.Item(a(1)).Show()
                    Case "quit"
                        RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown)
                        ' The client is gone: an add-on still running is stopped, as failing.
                        Print("[error] the add-on did not end when the client shut down")
                        Environment.Exit(1)
                    Case Else : Print("[error] unknown action: " & CurrentAction)
                End Select
            Catch ex As Exception
                Print("[error] " & CurrentAction & " : " & ex.Message)
            End Try
        End Sub

        ''' <summary>A document form in add mode: buttons "1" and "2", DocNum field "8".</summary>
        Private Sub OpenDocument(ByVal pFormType As String, ByVal pFormUID As String)
            Dim form As New Form(Me, pFormUID, pFormType) With {.Mode = BoFormMode.fm_ADD_MODE, .Width = 560, .Height = 480, .Visible = True}
            form.Items.Add("1", BoFormItemTypes.it_BUTTON).Specific.Caption = "Ajouter"
            form.Items.Add("2", BoFormItemTypes.it_BUTTON).Specific.Caption = "Annuler"
            form.Items.Add("8", BoFormItemTypes.it_EDIT)
            Dim top As Integer = 420
            For Each uid As String In {"1", "2"}
                Dim button As Item = form.Items.Item(uid)
                button.Left = If(uid = "1", 6, 77)
                button.Top = top
                button.Width = 65
                button.Height = 20
            Next
            Forms.Open(form)
            RaiseItem(form, BoEventTypes.et_FORM_LOAD)
        End Sub
#End Region

#Region "Batch XML"
        ''' <summary>Builds the forms of SAP's batch XML: form attributes, user data sources, data tables,
        ''' items with their captions and bindings, grid columns.</summary>
        Public Sub LoadBatchActions(ByRef XmlStr As String)
            ' Only forms under an action of type "add" are read; other actions, and attributes or
            ' elements not read below, are ignored, where the client applies them.
            Dim xml As New XmlDocument
            xml.LoadXml(XmlStr)
            For Each f As XmlElement In xml.SelectNodes("/Application/forms/action[@type='add']/form")
                Dim form As New Form(Me, f.GetAttribute("uid"), f.GetAttribute("FormType")) With {.Title = f.GetAttribute("title")}
                For Each attr As String In {"left", "top", "width", "height"}
                    If f.HasAttribute(attr) Then CallByName(form, attr, CallType.Let, CInt(f.GetAttribute(attr)))
                Next
                For Each ds As XmlElement In f.SelectNodes("datasources/userdatasources/action/datasource")
                    form.DataSources.UserDataSources.List(ds.GetAttribute("uid")) = New UserDataSource
                Next
                For Each dt As XmlElement In f.SelectNodes("datasources/DataTables/DataTable")
                    Dim table As New DataTable
                    For Each c As XmlElement In dt.SelectNodes("Columns/Column")
                        table.Columns.Add(c.GetAttribute("Uid"), c.GetAttribute("Type"))
                    Next
                    form.DataSources.DataTables.List(dt.GetAttribute("Uid")) = table
                Next
                For Each i As XmlElement In f.SelectNodes("items/action/item")
                    Dim item As Item = form.Items.Add(i.GetAttribute("uid"), CType(CInt(i.GetAttribute("type")), BoFormItemTypes))
                    For Each attr As String In {"left", "top", "width", "height"}
                        If i.HasAttribute(attr) Then CallByName(item, attr, CallType.Let, CInt(i.GetAttribute(attr)))
                    Next
                    Dim spec As XmlElement = i.SelectSingleNode("specific")
                    Dim bind As XmlElement = i.SelectSingleNode("databind[@databound='1']")
                    If bind IsNot Nothing Then item.Source = form.DataSources.UserDataSources.Item(bind.GetAttribute("alias"))
                    If spec Is Nothing Then Continue For
                    If spec.HasAttribute("caption") Then item.Specific.Caption = spec.GetAttribute("caption")
                    If item.Type = BoFormItemTypes.it_GRID Then
                        Dim grid As Grid = item.Specific
                        grid.DataTable = form.DataSources.DataTables.Item(spec.GetAttribute("DataTable"))
                        For Each c As XmlElement In spec.SelectNodes("GridColumns/GridColumn")
                            grid.Columns.Add(c.GetAttribute("UniqueID"), CType(CInt(c.GetAttribute("Type")), BoGridColumnType))
                        Next
                    End If
                Next
                Forms.Open(form)
                form.Visible = f.GetAttribute("visible") <> "0"
            Next
        End Sub
#End Region

    End Class

    Public Class ItemEvent
        Public Property FormUID As String
        Public Property FormTypeEx As String
        Public Property ItemUID As String = ""
        Public Property ColUID As String = ""
        Public Property Row As Integer = -1
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
    End Class

    Public Class MenuEvent
        Public Property MenuUID As String
        Public Property BeforeAction As Boolean
    End Class

    Public Class BusinessObjectInfo
        Public Property FormUID As String
        Public Property FormTypeEx As String
        Public Property Type As String
        Public Property EventType As BoEventTypes
        Public Property BeforeAction As Boolean
        Public Property ActionSuccess As Boolean
        Public Property ObjectKey As String
    End Class

    Public Class EventFilters
        Friend ReadOnly List As New List(Of EventFilter)

        Public Function Add(ByVal EventType As BoEventTypes) As EventFilter
            Dim filter As New EventFilter With {.EventType = EventType}
            List.Add(filter)
            Return filter
        End Function
    End Class

    Public Class EventFilter
        Public Property EventType As BoEventTypes
        Friend ReadOnly FormTypes As New List(Of String)

        Public Sub AddEx(ByVal FormType As String)
            FormTypes.Add(FormType.Trim)
        End Sub
    End Class

    Public Class StatusBar
        Private ReadOnly App As Application

        Friend Sub New(ByVal pApp As Application)
            App = pApp
        End Sub

        ''' <summary>
        ''' Seconds and Type are ignored, so every message prints alike, where the client shows it
        ''' by its type and for the given time.
        ''' </summary>
        Public Sub SetText(ByVal Text As String, Optional ByVal Seconds As BoMessageTime = BoMessageTime.bmt_Short, Optional ByVal Type As BoStatusBarMessageType = BoStatusBarMessageType.smt_Warning)
            App.Print("[status] " & Text)
        End Sub
    End Class

#Region "Menus"
    Public Class Menus
        Private ReadOnly App As Application
        Private ReadOnly Parent As MenuItem

        Friend Sub New(ByVal pApp As Application, Optional ByVal pParent As MenuItem = Nothing)
            App = pApp
            Parent = pParent
        End Sub

        Public Function Exists(ByVal UniqueID As String) As Boolean
            Return App.AllMenus.ContainsKey(UniqueID)
        End Function

        Public Function Item(ByVal Index As Object) As MenuItem
            If Not Exists(Index.ToString) Then Throw New COMException("Menu - Not found")
            Return App.AllMenus(Index.ToString)
        End Function

        ''' <summary>Removes the menu and everything under it.</summary>
        Public Sub RemoveEx(ByVal UniqueID As String)
            For Each child As String In Item(UniqueID).Children.ToList
                RemoveEx(child)
            Next
            App.AllMenus.Values.ToList.ForEach(Sub(m) m.Children.Remove(UniqueID))
            App.AllMenus.Remove(UniqueID)
        End Sub

        Public Function Add(ByVal UniqueID As String, ByVal [String] As String, ByVal Type As BoMenuType, ByVal Position As Integer) As MenuItem
            If Exists(UniqueID) Then Throw New COMException("Menu - Already exists")
            Dim menu As New MenuItem(App, UniqueID, [String]) With {.Type = Type}
            App.AllMenus(UniqueID) = menu
            Parent.Children.Insert(Math.Max(0, Math.Min(Position, Parent.Children.Count)), UniqueID)
            Return menu
        End Function
    End Class

    Public Class MenuItem
        Public ReadOnly Property UID As String
        Public Property [String] As String
        Public Property Type As BoMenuType = BoMenuType.mt_POPUP
        Public ReadOnly Property SubMenus As Menus
        Friend ReadOnly Children As New List(Of String)

        Friend Sub New(ByVal pApp As Application, ByVal pUID As String, ByVal pString As String)
            UID = pUID
            [String] = pString
            SubMenus = New Menus(pApp, Me)
        End Sub
    End Class
#End Region

#Region "Forms"
    Public Class Forms
        Private ReadOnly App As Application
        Private ReadOnly List As New List(Of Form)

        Friend Sub New(ByVal pApp As Application)
            App = pApp
        End Sub

        Friend Sub Open(ByVal pForm As Form)
            If List.Any(Function(f) f.UniqueID = pForm.UniqueID) Then Throw New COMException("Form - Already exists [66000-11]")
            List.Add(pForm)
        End Sub

        Friend Sub Remove(ByVal pForm As Form)
            List.Remove(pForm)
        End Sub

        Public Function Item(ByVal Index As Object) As Form
            Dim form As Form = If(TypeOf Index Is String, List.FirstOrDefault(Function(f) f.UniqueID = Index.ToString), List.ElementAtOrDefault(CInt(Index)))
            If form Is Nothing Then Throw New COMException("Form - Invalid Form")
            Return form
        End Function

        ''' <summary>The visible form selected last; the main menu form stays open under the others.</summary>
        Public ReadOnly Property ActiveForm As Form
            Get
                Return List.Where(Function(f) f.Visible).OrderBy(Function(f) f.Selected).Last
            End Get
        End Property

        ''' <summary>
        ''' BorderStyle is ignored here, while the real client draws the form with that border.
        ''' </summary>
        Public Function Add(ByVal FormType As String, Optional ByVal BorderStyle As BoFormTypes = BoFormTypes.ft_Sizable, Optional ByVal UniqueID As String = "") As Form
            Dim form As New Form(App, If(UniqueID = "" OrElse UniqueID = "-1", FormType, UniqueID), FormType) With {.Visible = True}
            Open(form)
            Return form
        End Function
    End Class

    Public Class Form
        Private ReadOnly App As Application
        Private Shared SelectCount As Long
        Private IsVisible As Boolean
        Friend Selected As Long

        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property TypeEx As String
        Public Property Title As String = ""
        Public Property Left As Integer = 100
        Public Property Top As Integer = 100
        Public Property Width As Integer = 400
        Public Property Height As Integer = 300
        Public Property Mode As BoFormMode = BoFormMode.fm_OK_MODE
        Public Property Modal As Boolean = False
        Public ReadOnly Property Items As Items
        Public ReadOnly Property DataSources As New DataSources
        Public ReadOnly Property Settings As New FormSettings
        Public Property Frozen As Boolean

        Friend Sub New(ByVal pApp As Application, ByVal pUID As String, ByVal pType As String)
            App = pApp
            UniqueID = pUID
            TypeEx = pType
            Items = New Items(Me)
        End Sub

        Public Property Visible As Boolean
            Get
                Return IsVisible
            End Get
            Set(ByVal value As Boolean)
                If value AndAlso Not IsVisible Then [Select]()
                IsVisible = value
            End Set
        End Property

        Public Sub [Select]()
            SelectCount += 1
            Selected = SelectCount
        End Sub

        ''' <summary>
        ''' Only the flag is kept; nothing is drawn here, where the client stops redrawing the form
        ''' until it is unfrozen.
        ''' </summary>
        Public Sub Freeze(ByVal newVal As Boolean)
            Frozen = newVal
        End Sub

        ''' <summary>Closes the form, unless the add-on refuses its close event.</summary>
        Public Sub Close()
            ' Only et_FORM_CLOSE is raised here; the real client also sends et_FORM_UNLOAD when
            ' the form goes.
            If App.RaiseItem(Me, BoEventTypes.et_FORM_CLOSE) Then App.Forms.Remove(Me)
        End Sub

        ''' <summary>Prints the form's position, its fields with their values and its grids' rows.</summary>
        Friend Sub Show()
            App.Print("[form] " & UniqueID & " type=" & TypeEx & " mode=" & Mode.ToString & " visible=" & Visible & " left=" & Left & " top=" & Top & " width=" & Width & " height=" & Height)
            For Each item As Item In Items.List
                If item.Type = BoFormItemTypes.it_GRID Then
                    Dim grid As Grid = item.Specific
                    App.Print("[grid] " & item.UniqueID & " " & String.Join(" | ", grid.DataTable.Columns.Names))
                    For row As Integer = 0 To grid.Rows.Count - 1
                        Dim r As Integer = grid.GetDataTableRowIndex(row)
                        App.Print("[row] " & row & If(grid.Rows.IsSelected(row), " * ", " ") & String.Join(" | ", grid.DataTable.Columns.Names.Select(Function(c) grid.Display(c, r))))
                    Next
                Else
                    App.Print("[field] " & item.UniqueID & " = " & item.Text)
                End If
            Next
        End Sub
    End Class

    Public Class FormSettings
        Public Property MatrixUID As String
        Public Property Enabled As Boolean
    End Class

    Public Class DataSources
        Public ReadOnly Property UserDataSources As New UserDataSources
        Public ReadOnly Property DataTables As New DataTables
    End Class

    ''' <summary>Members kept by their unique ID.</summary>
    Public Class Named(Of T)
        Friend ReadOnly List As New Dictionary(Of String, T)

        Public Function Item(ByVal Index As Object) As T
            If Not List.ContainsKey(Index.ToString) Then Throw New COMException("Item - Invalid " & GetType(T).Name & " " & Index.ToString)
            Return List(Index.ToString)
        End Function
    End Class

    Public Class UserDataSources
        Inherits Named(Of UserDataSource)
    End Class

    Public Class UserDataSource
        Public Property ValueEx As String = ""
    End Class

    Public Class DataTables
        Inherits Named(Of DataTable)
    End Class

    Public Class Items
        Friend ReadOnly Form As Form
        Friend ReadOnly List As New List(Of Item)

        Friend Sub New(ByVal pForm As Form)
            Form = pForm
        End Sub

        Public Function Item(ByVal Index As Object) As Item
            Dim found As Item = If(TypeOf Index Is String, List.FirstOrDefault(Function(i) i.UniqueID = Index.ToString), List.ElementAtOrDefault(CInt(Index)))
            If found Is Nothing Then Throw New COMException("Item - Invalid item " & Index.ToString & " [66000-3]")
            Return found
        End Function

        Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
            Dim item As New Item(Form, UniqueID, Type)
            List.Add(item)
            Return item
        End Function
    End Class

    ''' <summary>An item; an edit or check box bound to a user data source reads and writes it.</summary>
    Public Class Item
        Friend ReadOnly Form As Form
        Public ReadOnly Property UniqueID As String
        Public ReadOnly Property Type As BoFormItemTypes
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Width As Integer = 80
        Public Property Height As Integer = 15
        Public ReadOnly Property Specific As Object
        Friend Source As UserDataSource
        Friend Value As String = ""

        Friend Sub New(ByVal pForm As Form, ByVal pUID As String, ByVal pType As BoFormItemTypes)
            Form = pForm
            UniqueID = pUID
            Type = pType
            ' Every other type, a combo box included, gets an EditText as its Specific, where the
            ' UI API gives a ComboBox object for a combo box item.
            Select Case pType
                Case BoFormItemTypes.it_GRID : Specific = New Grid
                Case BoFormItemTypes.it_CHECK_BOX : Specific = New CheckBox
                Case BoFormItemTypes.it_BUTTON : Specific = New Button
                Case BoFormItemTypes.it_STATIC : Specific = New StaticText
                Case Else : Specific = New EditText(Me)
            End Select
        End Sub

        Friend Property Text As String
            Get
                If Source IsNot Nothing Then Return Source.ValueEx
                If TypeOf Specific Is Button OrElse TypeOf Specific Is StaticText Then Return Specific.Caption
                Return Value
            End Get
            Set(ByVal pValue As String)
                If Source IsNot Nothing Then Source.ValueEx = pValue Else Value = pValue
            End Set
        End Property

        ''' <summary>The "set" action: what the user types into an edit.</summary>
        Friend Sub SetText(ByVal pText As String)
            Text = pText
            If Form.Mode = BoFormMode.fm_OK_MODE AndAlso Source Is Nothing Then Form.Mode = BoFormMode.fm_UPDATE_MODE
        End Sub

        ''' <summary>Pressing a check box flips its value between the before and after events.</summary>
        Friend Sub Press()
            If TypeOf Specific Is CheckBox Then
                Dim box As CheckBox = Specific
                Text = If(Text = box.ValOn, box.ValOff, box.ValOn)
            End If
        End Sub
    End Class

    Public Class Button
        Public Property Caption As String = ""
    End Class

    Public Class StaticText
        Public Property Caption As String = ""
    End Class

    Public Class EditText
        Private ReadOnly Owner As Item

        Friend Sub New(ByVal pOwner As Item)
            Owner = pOwner
        End Sub

        Public Property [String] As String
            Get
                Return Owner.Text
            End Get
            Set(ByVal value As String)
                Owner.Text = value
            End Set
        End Property
    End Class

    Public Class CheckBox
        Public Property Caption As String = ""
        Public Property ValOn As String = "Y"
        Public Property ValOff As String = "N"
    End Class
#End Region

#Region "Grid"
    Public Class DataTable
        Public ReadOnly Property Columns As New DataColumns
        Public ReadOnly Property Rows As DataRows
        Friend ReadOnly Data As New List(Of Dictionary(Of String, Object))

        Public Sub New()
            Rows = New DataRows(Me)
        End Sub

        Public Function GetValue(ByVal Column As Object, ByVal rowIndex As Integer) As Object
            Return Data(rowIndex)(Columns.Name(Column))
        End Function

        Public Sub SetValue(ByVal Column As Object, ByVal rowIndex As Integer, ByVal Value As Object)
            Data(rowIndex)(Columns.Name(Column)) = Value
        End Sub
    End Class

    Public Class DataColumns
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Types As New Dictionary(Of String, String)

        Friend Sub Add(ByVal pUID As String, ByVal pType As String)
            Names.Add(pUID)
            Types(pUID) = pType
        End Sub

        Friend Function Name(ByVal pColumn As Object) As String
            Dim n As String = If(TypeOf pColumn Is String, pColumn.ToString, Names.ElementAtOrDefault(CInt(pColumn)))
            If n Is Nothing OrElse Not Names.Contains(n) Then Throw New COMException("DataTable - Invalid column " & pColumn.ToString)
            Return n
        End Function
    End Class

    Public Class DataRows
        Private ReadOnly Table As DataTable
        Friend Event Cleared()

        Friend Sub New(ByVal pTable As DataTable)
            Table = pTable
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Table.Data.Count
            End Get
        End Property

        ''' <summary>Adds empty rows: "" in text columns, Nothing in date columns, 0 in numbers.</summary>
        Public Sub Add(Optional ByVal Count As Integer = 1)
            For i As Integer = 1 To Count
                Table.Data.Add(Table.Columns.Names.ToDictionary(Function(c) c, Function(c) CObj(If(Table.Columns.Types(c) = "4", Nothing, If(Table.Columns.Types(c) = "2", CObj(0), "")))))
            Next
        End Sub

        Public Sub Clear()
            Table.Data.Clear()
            RaiseEvent Cleared()
        End Sub
    End Class

    Public Class Grid
        Private WithEvents Rows_ As DataRows
        Private Table As DataTable
        Public ReadOnly Property Columns As New GridColumns(Me)
        Public ReadOnly Property Rows As New GridRows(Me)
        Friend SortColumn As String
        Friend SortDescending As Boolean

        Public Property DataTable As DataTable
            Get
                Return Table
            End Get
            Set(ByVal value As DataTable)
                Table = value
                Rows_ = value.Rows
            End Set
        End Property

        Private Sub Rows_Cleared() Handles Rows_.Cleared
            Rows.SelectedRows.List.Clear()
        End Sub

        ''' <summary>The DataTable row shown at a grid row: the grid shows the rows sorted by its sort column.</summary>
        Public Function GetDataTableRowIndex(ByVal RowIndex As Integer) As Integer
            Dim order As List(Of Integer) = Enumerable.Range(0, Table.Rows.Count).ToList
            If SortColumn IsNot Nothing Then
                Dim key As Func(Of Integer, Object) = Function(r) Table.GetValue(SortColumn, r)
                order = If(SortDescending, order.OrderByDescending(key, Comparer(Of Object).Default), order.OrderBy(key, Comparer(Of Object).Default)).ToList
            End If
            Return order(RowIndex)
        End Function

        ''' <summary>A cell as the grid shows it: a combo box column shows the description of its value.</summary>
        Friend Function Display(ByVal pColumn As String, ByVal pRow As Integer) As String
            Dim value As Object = Table.GetValue(pColumn, pRow)
            Dim combo As ComboBoxColumn = TryCast(Columns.List.FirstOrDefault(Function(c) c.UniqueID = pColumn), ComboBoxColumn)
            ' With cdt_both only the value is shown here, where the client shows value and
            ' description together.
            If combo IsNot Nothing AndAlso combo.DisplayType = BoComboDisplayType.cdt_Description Then
                Dim v As ValidValue = combo.ValidValues.List.FirstOrDefault(Function(x) x.Value = CStr(value))
                If v IsNot Nothing Then Return v.Description
            End If
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm")
            Return If(value Is Nothing, "", value.ToString)
        End Function
    End Class

    Public Class GridColumns
        Private ReadOnly Grid As Grid
        Friend ReadOnly List As New List(Of GridColumn)

        Friend Sub New(ByVal pGrid As Grid)
            Grid = pGrid
        End Sub

        Friend Sub Add(ByVal pUID As String, ByVal pType As BoGridColumnType)
            Dim column As GridColumn = If(pType = BoGridColumnType.gct_ComboBox, New ComboBoxColumn, New EditTextColumn)
            column.Init(Grid, pUID, pType)
            List.Add(column)
        End Sub

        Public Function Item(ByVal Index As Object) As GridColumn
            Dim found As GridColumn = If(TypeOf Index Is String, List.FirstOrDefault(Function(c) c.UniqueID = Index.ToString), List.ElementAtOrDefault(CInt(Index)))
            If found Is Nothing Then Throw New COMException("Grid - Invalid column " & Index.ToString)
            Return found
        End Function
    End Class

    Public Class GridColumn
        Public Property UniqueID As String
        Public Property Type As BoGridColumnType
        Public Property TitleObject As ColumnTitle

        Friend Sub Init(ByVal pGrid As Grid, ByVal pUID As String, ByVal pType As BoGridColumnType)
            UniqueID = pUID
            Type = pType
            TitleObject = New ColumnTitle(pGrid, pUID)
        End Sub
    End Class

    Public Class EditTextColumn
        Inherits GridColumn
    End Class

    Public Class ComboBoxColumn
        Inherits GridColumn
        Public ReadOnly Property ValidValues As New ValidValues
        Public Property DisplayType As BoComboDisplayType = BoComboDisplayType.cdt_Value
    End Class

    Public Class ValidValues
        Friend ReadOnly List As New List(Of ValidValue)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add(ByVal Value As String, ByVal Description As String) As ValidValue
            If List.Any(Function(x) x.Value = Value) Then Throw New COMException("Valid value already exists")
            Dim v As New ValidValue With {.Value = Value, .Description = Description}
            List.Add(v)
            Return v
        End Function

        Public Sub Remove(ByVal Index As Object, Optional ByVal SearchKey As BoSearchKey = BoSearchKey.psk_ByValue)
            Select Case SearchKey
                Case BoSearchKey.psk_Index : List.RemoveAt(CInt(Index))
                Case BoSearchKey.psk_ByDescription : List.RemoveAll(Function(v) v.Description = Index.ToString)
                Case Else : List.RemoveAll(Function(v) v.Value = Index.ToString)
            End Select
        End Sub
    End Class

    Public Class ValidValue
        Public Property Value As String
        Public Property Description As String
    End Class

    Public Class ColumnTitle
        Private ReadOnly Grid As Grid
        Private ReadOnly Column As String
        Public Property Sortable As Boolean

        Friend Sub New(ByVal pGrid As Grid, ByVal pColumn As String)
            Grid = pGrid
            Column = pColumn
        End Sub

        Public Sub Sort(ByVal sortType As BoGridSortType)
            If Not Sortable Then Throw New COMException("Column - Not sortable")
            Grid.SortColumn = Column
            Grid.SortDescending = (sortType = BoGridSortType.gst_Descending)
        End Sub
    End Class

    Public Class GridRows
        Private ReadOnly Grid As Grid
        Public ReadOnly Property SelectedRows As New SelectedRows

        Friend Sub New(ByVal pGrid As Grid)
            Grid = pGrid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Grid.DataTable.Rows.Count
            End Get
        End Property

        Public Function IsSelected(ByVal RowIndex As Integer) As Boolean
            Return SelectedRows.List.Contains(RowIndex)
        End Function
    End Class

    ''' <summary>Selected grid rows, kept in the order they were selected.</summary>
    Public Class SelectedRows
        Friend ReadOnly List As New List(Of Integer)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Sub Add(ByVal RowIndex As Integer)
            If Not List.Contains(RowIndex) Then List.Add(RowIndex)
        End Sub

        Public Sub Remove(ByVal RowIndex As Integer)
            List.Remove(RowIndex)
        End Sub

        Public Sub Clear()
            List.Clear()
        End Sub

        Public Function Item(ByVal Index As Object, Optional ByVal OrderType As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
            Return If(OrderType = BoOrderType.ot_RowOrder, List.OrderBy(Function(r) r).ToList, List)(CInt(Index))
        End Function
    End Class
#End Region

End Namespace
