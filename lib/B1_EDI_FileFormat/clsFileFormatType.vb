''' <summary>
''' A file type of the EDI exchanges, bound to the form types it handles. The menus and events do
''' nothing unless a file type handles them.
''' </summary>
Public MustInherit Class clsFileFormatType

    ''' <summary>The company database is on HANA (otherwise on SQL Server).</summary>
    Public Shared IsB1HVersion As Boolean = False

    Public FormatID As String
    Public ReadOnly formType As New List(Of String)
    Public ShowButtonTreatment As Boolean = False
    Public LastErrorString As String = ""

    Public Overridable Sub InitMenus(ByVal pApp As SAPbouiCOM.Application)
    End Sub

    ''' <summary>True when the file type handled the menu event, which then goes no further.</summary>
    Public Overridable Function menuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef pBubbleEvent As Boolean, ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company) As Boolean
        Return False
    End Function

    ''' <summary>True when the file type handled the item event, which then goes no further.</summary>
    Public Overridable Function ItemEvents(ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean, ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company) As Boolean
        Return False
    End Function

    ''' <summary>Checks the form's input before the document is added; False refuses the add.</summary>
    Public MustOverride Function ControlSaisies(ByVal pFormUID As String, ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company) As Boolean

    ''' <summary>Checks that the saved document can be exported; False with LastErrorString otherwise.
    ''' pApp, when given, tells the user too.</summary>
    Public MustOverride Function Controls(ByVal pCompany As SAPbobsCOM.Company, ByVal pObjType As String, ByVal pDocEntry As String, ByVal pApp As SAPbouiCOM.Application) As Boolean

    ''' <summary>Runs after a save: -1 error, 0 nothing done, else done; LastErrorString says what.</summary>
    Public MustOverride Function DoAfterActions(ByVal pCompany As SAPbobsCOM.Company, ByRef pInfo As SAPbouiCOM.BusinessObjectInfo, ByVal pDocEntry As String) As Integer

    ''' <summary>The EDI tools for a saved document; False when none of this file type applies.</summary>
    Public MustOverride Function ShowEDITools(ByVal pDocType As clsDocTypeDefinition, ByVal pDocNum As String, ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company) As Boolean

End Class
