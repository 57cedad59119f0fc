Imports System.IO

''' <summary>
''' The XML file type: each document of an export row (U_Type 'E', U_FileType "XML", its object type)
''' is written, as the DI API saves it, into the row's export folder U_ExpDir.
''' </summary>
Public Class clsFileFormatXML
    Inherits clsFileFormatType

    Public Sub New()
        FormatID = "XML"
        ShowButtonTreatment = True
        If clsDocTypeDefinition.DocList.Count = 0 Then clsDocTypeDefinition.LoadDocDefinition()
        formType.AddRange(clsDocTypeDefinition.DocList.Values.Select(Function(d) d.FormType))
    End Sub

    ''' <summary>The export folders of this file type's export rows for the object type.</summary>
    Private Function ExportDirs(ByVal pCompany As SAPbobsCOM.Company, ByVal pObjType As String) As List(Of String)
        Dim rs As SAPbobsCOM.Recordset = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs.DoQuery("SELECT ""U_FileType"", ""U_Objtype"", ""U_ExpDir"" FROM ""@IXVINOR_EDI_PARAMS"" WHERE ""U_Type"" = 'E'")
        Dim dirs As New List(Of String)
        While Not rs.EoF
            If rs.Fields.Item(0).Value.ToString = FormatID AndAlso rs.Fields.Item(1).Value.ToString = pObjType Then dirs.Add(rs.Fields.Item(2).Value.ToString)
            rs.MoveNext()
        End While
        Return dirs
    End Function

    ''' <summary>Refuses when an export folder of the object type doesn't exist.</summary>
    Public Overrides Function Controls(ByVal pCompany As SAPbobsCOM.Company, ByVal pObjType As String, ByVal pDocEntry As String, ByVal pApp As SAPbouiCOM.Application) As Boolean
        For Each dir As String In ExportDirs(pCompany, pObjType)
            If Not Directory.Exists(dir) Then
                LastErrorString = "le répertoire d'export """ & dir & """ n'existe pas."
                If pApp IsNot Nothing Then pApp.MessageBox("Contrôle EDI : " & LastErrorString, 1, "Ok", "", "")
                Return False
            End If
        Next
        Return True
    End Function

    Public Overrides Function ControlSaisies(ByVal pFormUID As String, ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company) As Boolean
        Dim formTypeEx As String = pApp.Forms.Item(pFormUID).TypeEx
        Dim docType As clsDocTypeDefinition = clsDocTypeDefinition.DocList.Values.FirstOrDefault(Function(d) d.FormType = formTypeEx)
        Return docType Is Nothing OrElse Controls(pCompany, docType.ObjType, "", pApp)
    End Function

    ''' <summary>Exports the document after it is added or updated; other events do nothing.</summary>
    Public Overrides Function DoAfterActions(ByVal pCompany As SAPbobsCOM.Company, ByRef pInfo As SAPbouiCOM.BusinessObjectInfo, ByVal pDocEntry As String) As Integer
        If pInfo.BeforeAction OrElse (pInfo.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD AndAlso pInfo.EventType <> SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE) Then Return 0
        Return Export(pCompany, pInfo.Type, pDocEntry)
    End Function

    ''' <summary>
    ''' Writes the document into each export folder of its type, as TABLE_DocNum.xml: 1 with the files
    ''' in LastErrorString, 0 without export row, -1 with the error in LastErrorString.
    ''' </summary>
    Private Function Export(ByVal pCompany As SAPbobsCOM.Company, ByVal pObjType As String, ByVal pDocEntry As String) As Integer
        Dim dirs As List(Of String) = ExportDirs(pCompany, pObjType)
        If dirs.Count = 0 Then Return 0
        Try
            Dim doc As SAPbobsCOM.Documents = pCompany.GetBusinessObject(CInt(pObjType))
            If Not doc.GetByKey(CInt(pDocEntry)) Then Throw New Exception("le document " & pDocEntry & " est introuvable.")
            Dim files As New List(Of String)
            For Each dir As String In dirs
                files.Add(Path.Combine(dir, clsDocTypeDefinition.DocList(pObjType).TableName & "_" & doc.DocNum & ".xml"))
                doc.SaveXML(files.Last)
            Next
            LastErrorString = String.Join(", ", files)
            Return 1
        Catch ex As Exception
            LastErrorString = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>Offers to export the saved document again, and says where it went.</summary>
    Public Overrides Function ShowEDITools(ByVal pDocType As clsDocTypeDefinition, ByVal pDocNum As String, ByVal pApp As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company) As Boolean
        If ExportDirs(pCompany, pDocType.ObjType).Count = 0 Then Return False
        If pApp.MessageBox("Voulez-vous exporter à nouveau le document n°" & pDocNum & " ?", 2, "Oui", "Non", "") <> 1 Then Return True
        Dim bridge As SAPbobsCOM.SBObob = pCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)
        Dim rs As SAPbobsCOM.Recordset = bridge.GetObjectKeyBySingleValue(CInt(pDocType.ObjType), "DocNum", pDocNum, SAPbobsCOM.BoQueryConditions.bqc_Equal)
        If rs.EoF Then
            pApp.MessageBox("Erreur de l'export EDI : le document n°" & pDocNum & " est introuvable.", 1, "Ok", "", "")
        ElseIf Export(pCompany, pDocType.ObjType, rs.Fields.Item(0).Value.ToString) = 1 Then
            pApp.MessageBox("Document exporté : " & LastErrorString, 1, "Ok", "", "")
        Else
            pApp.MessageBox("Erreur de l'export EDI : " & LastErrorString, 1, "Ok", "", "")
        End If
        Return True
    End Function

End Class
