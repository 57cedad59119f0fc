Imports System.Xml
Imports IXVINOR_ClassLib

''' <summary>
''' The shared connections to the client (UI API) and to the company (DI API), with the tools'
''' settings, log, status bar and form helpers.
''' </summary>
Public Class SBOTools

    Public Shared SBOapp As SAPbouiCOM.Application
    Public Shared SBOcomp As SAPbobsCOM.Company
    Public Shared SBOforms As SAPbouiCOM.Forms
    Public Shared LastErrorNum As Integer = 0
    Public Shared LastErrorString As String = ""
    ''' <summary>AddLog keeps the messages of this level and below; 0 keeps none.</summary>
    Public Shared LogLevel As Integer = 0

    Private Const SettingsTable As String = "IXVINOR_SETTINGS"
    Private Const LogTable As String = "IXVINOR_LOG"
    Private Shared LogCount As Integer = 0

#Region "Connection"
    ''' <summary>
    ''' Connects to the client, then, unless pNoDI, to its company by single sign-on. On failure
    ''' returns False with LastErrorNum and LastErrorString, shown in a message box with pShowError.
    ''' </summary>
    Public Shared Function Connect(ByVal pConnectionString As String, ByVal pNoDI As Boolean, ByVal pShowError As Boolean) As Boolean
        Try
            Dim gui As New SAPbouiCOM.SboGuiApi
            gui.Connect(pConnectionString)
            SBOapp = gui.GetApplication()
            SBOforms = SBOapp.Forms
            If Not pNoDI Then SBOcomp = SBOapp.Company.GetDICompany()
            Return True
        Catch ex As Exception
            LastErrorNum = ex.HResult
            LastErrorString = ex.Message
            If pShowError Then MsgBox(LastErrorString, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

#Region "Settings and log"
    Public Shared Sub SaveSettings(ByVal pApp As String)
        LocalSaveSetting(pApp, "SBOTools", "LogLevel", LogLevel)
    End Sub

    Public Shared Sub LoadSettings(ByVal pApp As String)
        LogLevel = CInt(LocalGetSetting(pApp, "SBOTools", "LogLevel", LogLevel))
    End Sub

    ''' <summary>Creates the user table of the per-user form settings if it is missing.</summary>
    Public Shared Function InitIXVINOR_SBOTSQL() As Boolean
        Return AddUserTable(SBOcomp, SettingsTable, "IXVINOR paramètres") AndAlso
            AddUserField(SBOcomp, SettingsTable, "Value", "Valeur", SAPbobsCOM.BoFieldTypes.db_Alpha, 254)
    End Function

    ''' <summary>Creates the user table of the log if it is missing.</summary>
    Public Shared Function InitLogTable() As Boolean
        Return AddUserTable(SBOcomp, LogTable, "IXVINOR journal") AndAlso
            AddUserField(SBOcomp, LogTable, "User", "Utilisateur", SAPbobsCOM.BoFieldTypes.db_Alpha, 50) AndAlso
            AddUserField(SBOcomp, LogTable, "Level", "Niveau", SAPbobsCOM.BoFieldTypes.db_Numeric, 11) AndAlso
            AddUserField(SBOcomp, LogTable, "Text", "Texte", SAPbobsCOM.BoFieldTypes.db_Memo, 0)
    End Function

    ''' <summary>Adds the user table pTableName unless it exists; False with the DI error otherwise.</summary>
    Public Shared Function AddUserTable(ByVal pCompany As SAPbobsCOM.Company, ByVal pTableName As String, ByVal pDescription As String) As Boolean
        Dim md As SAPbobsCOM.UserTablesMD = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
        If md.GetByKey(pTableName) Then Return True
        md.TableName = pTableName
        md.TableDescription = pDescription
        md.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
        Return Added(pCompany, md.Add())
    End Function

    ''' <summary>Adds the field U_pFieldName to the user table unless it exists; False with the DI error otherwise.</summary>
    Public Shared Function AddUserField(ByVal pCompany As SAPbobsCOM.Company, ByVal pTableName As String, ByVal pFieldName As String, ByVal pDescription As String, ByVal pType As SAPbobsCOM.BoFieldTypes, ByVal pSize As Integer) As Boolean
        Dim md As SAPbobsCOM.UserFieldsMD = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
        md.TableName = "@" & pTableName
        md.Name = pFieldName
        md.Description = pDescription
        md.Type = pType
        md.Size = pSize
        md.EditSize = pSize
        Dim result As Integer = md.Add()
        ' -2035: the field exists already.
        Return result = -2035 OrElse Added(pCompany, result)
    End Function

    Private Shared Function Added(ByVal pCompany As SAPbobsCOM.Company, ByVal pResult As Integer) As Boolean
        If pResult = 0 Then Return True
        LastErrorNum = pResult
        LastErrorString = pCompany.GetLastErrorDescription
        Return False
    End Function

    ''' <summary>Keeps the text in the log table when pLevel is within the loaded log level.</summary>
    Public Shared Sub AddLog(ByVal pText As String, ByVal pLevel As Integer)
        If pLevel > LogLevel Then Exit Sub
        Try
            Dim row As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item(LogTable)
            LogCount += 1
            row.Code = Now.ToString("yyyyMMddHHmmssfff") & "_" & LogCount
            row.Name = row.Code
            row.UserFields.Fields.Item("U_User").Value = SBOcomp.UserName
            row.UserFields.Fields.Item("U_Level").Value = pLevel
            row.UserFields.Fields.Item("U_Text").Value = pText
            row.Add()
        Catch ex As Exception
            ' Logging never stops the treatment that logs.
            LastErrorString = ex.Message
        End Try
    End Sub
#End Region

#Region "Client"
    Public Shared Function FormExists(ByVal pFormUID As String) As Boolean
        Try
            SBOapp.Forms.Item(pFormUID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub StatusBarSetText(ByVal pText As String, ByVal pTime As SAPbouiCOM.BoMessageTime, ByVal pType As SAPbouiCOM.BoStatusBarMessageType)
        SBOapp.StatusBar.SetText(pText, pTime, pType)
    End Sub

    Public Shared Sub SetStatusBarMessage(ByVal pText As String, ByVal pTime As SAPbouiCOM.BoMessageTime, ByVal pIsError As Boolean)
        SBOapp.SetStatusBarMessage(pText, pTime, pIsError)
    End Sub

    ''' <summary>Loads a form file (.srf) without its comments.</summary>
    Public Shared Function LoadAndCleanSRF(ByVal pPath As String) As XmlDocument
        Dim xml As New XmlDocument
        xml.Load(pPath)
        For Each comment As XmlNode In xml.SelectNodes("//comment()")
            comment.ParentNode.RemoveChild(comment)
        Next
        Return xml
    End Function

    Private Shared Function SettingKey(ByVal pApp As String, ByVal pFormUID As String, ByVal pSuffix As String) As String
        Dim key As String = SBOcomp.UserName & "|" & pApp & "|" & pFormUID & "|" & pSuffix
        Return key.Substring(0, Math.Min(50, key.Length))
    End Function

    ''' <summary>Gives the form the position (pPosition) and size (pSize) kept for this user.</summary>
    Public Shared Sub FormLoadSettings(ByVal pApp As String, ByVal pFormUID As String, ByVal pPosition As Boolean, ByVal pSize As Boolean, ByVal pSuffix As String)
        Try
            Dim row As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item(SettingsTable)
            If Not row.GetByKey(SettingKey(pApp, pFormUID, pSuffix)) Then Exit Sub
            Dim values() As String = row.UserFields.Fields.Item("U_Value").Value.ToString.Split(";"c)
            Dim form As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
            If pPosition Then
                form.Left = CInt(values(0))
                form.Top = CInt(values(1))
            End If
            If pSize Then
                form.Width = CInt(values(2))
                form.Height = CInt(values(3))
            End If
        Catch ex As Exception
            LastErrorString = ex.Message
        End Try
    End Sub

    ''' <summary>Keeps the form's position and size for this user.</summary>
    Public Shared Sub FormSaveSettings(ByVal pApp As String, ByVal pFormUID As String, ByVal pPosition As Boolean, ByVal pSize As Boolean, ByVal pSuffix As String)
        Try
            Dim form As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
            Dim row As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item(SettingsTable)
            Dim key As String = SettingKey(pApp, pFormUID, pSuffix)
            Dim exists As Boolean = row.GetByKey(key)
            row.Code = key
            row.Name = key
            row.UserFields.Fields.Item("U_Value").Value = String.Join(";", form.Left, form.Top, form.Width, form.Height)
            If If(exists, row.Update(), row.Add()) <> 0 Then LastErrorString = SBOcomp.GetLastErrorDescription
        Catch ex As Exception
            LastErrorString = ex.Message
        End Try
    End Sub

    ''' <summary>A click on a grid row selects it, or unselects it when it was selected.</summary>
    Public Shared Sub SelectGridRow(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)
        If pGrid.Rows.IsSelected(pEvent.Row) Then
            pGrid.Rows.SelectedRows.Remove(pEvent.Row)
        Else
            pGrid.Rows.SelectedRows.Add(pEvent.Row)
        End If
    End Sub

    Public Shared Sub ClearComboBoxColumn(ByVal pColumn As SAPbouiCOM.ComboBoxColumn)
        While pColumn.ValidValues.Count > 0
            pColumn.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End While
    End Sub
#End Region

End Class
