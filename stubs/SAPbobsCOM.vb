' Stand-in for SAP Business One's DI API (SAPbobsCOM), which can't be had here. The company
' database is the SQLite file named by SBO_COMPANY_DB (standing in for a HANA server); every other
' *.db file beside it is attached as a schema of its name, listed by the temporary view SCHEMAS.
' Only the members that the add-on and its libraries call are here.
Imports Mono.Data.Sqlite

Namespace SAPbobsCOM

    ''' <summary>
    ''' Company holds the one SQLite connection that every other object here shares: Recordset, the
    ''' metadata objects, UserTable, Documents and SBObob are made by GetBusinessObject or reached
    ''' through Company's properties, and all of them run their SQL through its Query, Run and
    ''' Execute. Add and Update report failures as the return codes of Run, while Recordset.DoQuery
    ''' turns them into a COMException.
    ''' </summary>
    Public Enum BoObjectTypes
        oInvoices = 13
        oCreditNotes = 14
        oDeliveryNotes = 15
        oReturns = 16
        oOrders = 17
        oPurchaseInvoices = 18
        oPurchaseCreditNotes = 19
        oPurchaseDeliveryNotes = 20
        oPurchaseReturns = 21
        oPurchaseOrders = 22
        oQuotations = 23
        oUserFields = 152
        oUserTables = 153
        BoRecordset = 300
        BoBridge = 305
    End Enum

    Public Enum BoDataServerTypes
        dst_MSSQL = 1
        dst_MSSQL2005 = 4
        dst_MSSQL2008 = 6
        dst_HANADB = 9
    End Enum

    Public Enum BoXmlExportTypes
        xet_AllNodes = 0
        xet_ValidNodesOnly = 1
        xet_NodesAsProperties = 2
        xet_ExportImportMode = 3
    End Enum

    Public Enum BoFieldTypes
        db_Alpha = 0
        db_Memo = 1
        db_Numeric = 2
        db_Date = 3
        db_Float = 4
    End Enum

    Public Enum BoUTBTableType
        bott_NoObject = 0
    End Enum

    Public Enum BoQueryConditions
        bqc_Equal = 0
    End Enum

    Public Class Company

        Friend Connection As SqliteConnection
        Private LastError As String = ""

        Public Property Server As String = "localhost"
        Public Property UseTrusted As Boolean = False
        Public Property DbUserName As String = ""
        Public Property UserName As String
        Public Property CompanyDB As String
        Public Property XmlExportType As BoXmlExportTypes = BoXmlExportTypes.xet_AllNodes
        ''' <summary>
        ''' Fixed at dst_HANADB whatever the backing store, and Version is fixed too, where the DI
        ''' API reports those of the connected company.
        ''' </summary>
        Public ReadOnly Property DbServerType As BoDataServerTypes = BoDataServerTypes.dst_HANADB
        Public ReadOnly Property Version As Integer = 1000190
        Public ReadOnly Property UserTables As New UserTables(Me)

        ''' <summary>Opens the company file and attaches the other databases of its folder.</summary>
        Friend Sub New(ByVal pFile As String)
            CompanyDB = Path.GetFileNameWithoutExtension(pFile)
            ' The user name comes from SBO_USER, else "manager", and not from a login as in the DI
            ' API.
            UserName = If(Environment.GetEnvironmentVariable("SBO_USER"), "manager")
            Connection = New SqliteConnection("Data Source=" & pFile)
            Connection.Open()
            For Each other As String In Directory.GetFiles(Path.GetDirectoryName(Path.GetFullPath(pFile)), "*.db")
                If Path.GetFullPath(other) <> Path.GetFullPath(pFile) Then
                    Execute("ATTACH DATABASE @p0 AS """ & Path.GetFileNameWithoutExtension(other).Replace("""", """""") & """", other)
                End If
            Next
            Execute("CREATE TEMP VIEW SCHEMAS AS SELECT CASE name WHEN 'main' THEN '" & CompanyDB.Replace("'", "''") & "' ELSE name END AS SCHEMA_NAME FROM pragma_database_list WHERE name <> 'temp'")
        End Sub

        Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
            Select Case Object_Type
                Case BoObjectTypes.BoRecordset : Return New Recordset(Me)
                Case BoObjectTypes.oUserTables : Return New UserTablesMD(Me)
                Case BoObjectTypes.oUserFields : Return New UserFieldsMD(Me)
                Case BoObjectTypes.BoBridge : Return New SBObob(Me)
                Case BoObjectTypes.oInvoices To BoObjectTypes.oQuotations : Return New Documents(Me, Object_Type)
            End Select
            ' Only the object types listed above are served here; for any other type this stub
            ' throws, where the DI API offers business objects for many more types.
            Throw New COMException("Object type " & Object_Type & " is not supported")
        End Function

        Public Function GetLastErrorDescription() As String
            Return LastError
        End Function

        ''' <summary>Runs a statement; returns 0, or -1 with the error kept for GetLastErrorDescription.</summary>
        Friend Function Run(ByVal pSql As String, ByVal ParamArray pValues() As Object) As Integer
            Try
                Execute(pSql, pValues)
                Return 0
            Catch ex As SqliteException
                LastError = ex.Message
                Return If(ex.Message.Contains("duplicate") OrElse ex.Message.Contains("already exists") OrElse ex.Message.Contains("UNIQUE"), -2035, -1)
            End Try
        End Function

        Friend Sub Execute(ByVal pSql As String, ByVal ParamArray pValues() As Object)
            Using cmd As SqliteCommand = Command(pSql, pValues)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Friend Function Command(ByVal pSql As String, ByVal pValues() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(pSql, Connection)
            For i As Integer = 0 To pValues.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, pValues(i))
            Next
            Return cmd
        End Function

        ''' <summary>Runs a query and returns its column names and rows.</summary>
        Friend Function Query(ByVal pSql As String, ByVal ParamArray pValues() As Object) As KeyValuePair(Of String(), List(Of Object()))
            Using cmd As SqliteCommand = Command(pSql, pValues), reader As SqliteDataReader = cmd.ExecuteReader()
                Dim names(reader.FieldCount - 1) As String
                For i As Integer = 0 To reader.FieldCount - 1
                    names(i) = reader.GetName(i)
                Next
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
                Return New KeyValuePair(Of String(), List(Of Object()))(names, rows)
            End Using
        End Function

        Friend Function HasTable(ByVal pTable As String) As Boolean
            Return Query("SELECT 1 FROM sqlite_master WHERE type IN ('table', 'view') AND name = @p0", pTable).Value.Count > 0
        End Function

    End Class

    Public Class Recordset

        Private ReadOnly Comp As Company
        Private Names() As String = {}
        Private Rows As New List(Of Object())
        Private Position As Integer

        Friend Sub New(ByVal pCompany As Company)
            Comp = pCompany
        End Sub

        ''' <summary>Runs the SQL as given; "select top N ..." becomes "select ... limit N".</summary>
        Public Sub DoQuery(ByVal QueryStr As String)
            Dim top As Match = Regex.Match(QueryStr, "^\s*select\s+top\s+(\d+)\s+(.*?);?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If top.Success Then QueryStr = "select " & top.Groups(2).Value & " limit " & top.Groups(1).Value
            Try
                Fill(Comp.Query(QueryStr))
            Catch ex As SqliteException
                Throw New COMException(ex.Message)
            End Try
        End Sub

        Friend Sub Fill(ByVal pResult As KeyValuePair(Of String(), List(Of Object())))
            Names = pResult.Key
            Rows = pResult.Value
            Position = 0
        End Sub

        Public ReadOnly Property EoF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Names, If(EoF, Nothing, Rows(Position)))
            End Get
        End Property

    End Class

    Public Class Fields

        Private ReadOnly Names() As String
        Private ReadOnly Row() As Object

        Friend Sub New(ByVal pNames() As String, ByVal pRow() As Object)
            Names = pNames
            Row = pRow
        End Sub

        ''' <summary>A field by its index or by its name, in any letter case.</summary>
        Public Function Item(ByVal Index As Object) As Field
            Dim i As Integer
            If TypeOf Index Is String Then
                i = Array.FindIndex(Names, Function(n) String.Equals(n, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Else
                i = CInt(Index)
            End If
            If i < 0 OrElse i >= Names.Length Then Throw New COMException("Item - The field " & Index.ToString & " does not exist")
            If Row Is Nothing Then Throw New COMException("Recordset is at end of file")
            Return New Field(Names(i), Row(i))
        End Function

    End Class

    Public Class Field

        Public ReadOnly Property Name As String
        Private ReadOnly Data As Object

        Friend Sub New(ByVal pName As String, ByVal pValue As Object)
            Name = pName
            Data = pValue
        End Sub

        ''' <summary>Like the DI API, a null value reads as an empty string.</summary>
        Public ReadOnly Property Value As Object
            Get
                Return If(TypeOf Data Is DBNull, "", Data)
            End Get
        End Property

    End Class

    Public Class UserTablesMD

        Private ReadOnly Comp As Company
        Public Property TableName As String
        Public Property TableDescription As String
        Public Property TableType As BoUTBTableType = BoUTBTableType.bott_NoObject

        Friend Sub New(ByVal pCompany As Company)
            Comp = pCompany
        End Sub

        Public Function GetByKey(ByVal pTableName As String) As Boolean
            If Not Comp.HasTable("@" & pTableName) Then Return False
            TableName = pTableName
            Return True
        End Function

        ''' <summary>Creates the table "@NAME" with its Code and Name columns.</summary>
        Public Function Add() As Integer
            ' TableDescription and TableType are not read here, while the DI API also records the
            ' table and its description in the company's user-table metadata.
            Return Comp.Run("CREATE TABLE """ & "@" & TableName.Replace("""", """""") & """ (""Code"" NVARCHAR(50) NOT NULL PRIMARY KEY, ""Name"" NVARCHAR(100))")
        End Function

    End Class

    Public Class UserFieldsMD

        Private ReadOnly Comp As Company
        Public Property TableName As String
        Public Property Name As String
        Public Property Description As String
        Public Property Type As BoFieldTypes = BoFieldTypes.db_Alpha
        Public Property Size As Integer = 10
        Public Property EditSize As Integer = 10

        Friend Sub New(ByVal pCompany As Company)
            Comp = pCompany
        End Sub

        ''' <summary>Adds the column U_Name to TableName ("@NAME" for a user table).</summary>
        Public Function Add() As Integer
            ' Description and Size are not read: the column type comes from Type alone, with
            ' EditSize as the length of a text column. The DI API also records the field and its
            ' description in the company's user-field metadata, which this stub does not do.
            Dim sqlType As String = {"NVARCHAR(" & EditSize & ")", "NCLOB", "INTEGER", "DATE", "DOUBLE"}(Type)
            Return Comp.Run("ALTER TABLE """ & TableName.Replace("""", """""") & """ ADD COLUMN ""U_" & Name.Replace("""", """""") & """ " & sqlType)
        End Function

    End Class

    Public Class UserTables

        Private ReadOnly Comp As Company

        Friend Sub New(ByVal pCompany As Company)
            Comp = pCompany
        End Sub

        Public Function Item(ByVal Index As Object) As UserTable
            If Not Comp.HasTable("@" & Index.ToString) Then Throw New COMException("Item - User table " & Index.ToString & " does not exist")
            Return New UserTable(Comp, Index.ToString)
        End Function

    End Class

    ''' <summary>One row of a user table, kept by its Code.</summary>
    Public Class UserTable

        Private ReadOnly Comp As Company
        Private ReadOnly Table As String
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public ReadOnly Property UserFields As New UserFields

        Friend Sub New(ByVal pCompany As Company, ByVal pTable As String)
            Comp = pCompany
            Table = """@" & pTable.Replace("""", """""") & """"
            For Each column As String In Comp.Query("SELECT * FROM " & Table & " WHERE 0").Key
                If column.StartsWith("U_") Then UserFields.Fields.List.Add(column, New UserField)
            Next
        End Sub

        Public Function GetByKey(ByVal pCode As String) As Boolean
            Dim result = Comp.Query("SELECT * FROM " & Table & " WHERE ""Code"" = @p0", pCode)
            If result.Value.Count = 0 Then Return False
            For i As Integer = 0 To result.Key.Length - 1
                Dim value As Object = result.Value(0)(i)
                Select Case result.Key(i)
                    Case "Code" : Code = value.ToString
                    Case "Name" : Name = value.ToString
                    Case Else : UserFields.Fields.Item(result.Key(i)).Value = value
                End Select
            Next
            Return True
        End Function

        Public Function Add() As Integer
            Dim names As New List(Of String) From {"""Code""", """Name"""}
            Dim values As New List(Of Object) From {Code, Name}
            For Each f As KeyValuePair(Of String, UserField) In UserFields.Fields.List
                names.Add("""" & f.Key & """")
                values.Add(f.Value.Value)
            Next
            Return Comp.Run("INSERT INTO " & Table & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", Enumerable.Range(0, names.Count).Select(Function(i) "@p" & i)) & ")", values.ToArray)
        End Function

        Public Function Update() As Integer
            Dim sets As New List(Of String) From {"""Name"" = @p1"}
            Dim values As New List(Of Object) From {Code, Name}
            For Each f As KeyValuePair(Of String, UserField) In UserFields.Fields.List
                sets.Add("""" & f.Key & """ = @p" & values.Count)
                values.Add(f.Value.Value)
            Next
            Return Comp.Run("UPDATE " & Table & " SET " & String.Join(", ", sets) & " WHERE ""Code"" = @p0", values.ToArray)
        End Function

    End Class

    Public Class UserFields
        Public ReadOnly Property Fields As New UserFieldList
    End Class

    Public Class UserFieldList
        Friend ReadOnly List As New Dictionary(Of String, UserField)(StringComparer.OrdinalIgnoreCase)

        Public Function Item(ByVal Index As Object) As UserField
            If Not List.ContainsKey(Index.ToString) Then Throw New COMException("Item - The user field " & Index.ToString & " does not exist")
            Return List(Index.ToString)
        End Function
    End Class

    Public Class UserField
        Public Property Value As Object = DBNull.Value
    End Class

    ''' <summary>A marketing document (sales or purchase) of the table its object type names.</summary>
    Public Class Documents

        Private ReadOnly Comp As Company
        Private ReadOnly ObjectType As BoObjectTypes
        Private Header As KeyValuePair(Of String(), List(Of Object()))
        Private Lines As KeyValuePair(Of String(), List(Of Object()))
        Public Property DocEntry As Integer
        Public Property DocNum As Integer

        Friend Shared ReadOnly Tables As New Dictionary(Of BoObjectTypes, String) From {
            {BoObjectTypes.oInvoices, "INV"}, {BoObjectTypes.oCreditNotes, "RIN"}, {BoObjectTypes.oDeliveryNotes, "DLN"},
            {BoObjectTypes.oReturns, "RDN"}, {BoObjectTypes.oOrders, "RDR"}, {BoObjectTypes.oPurchaseInvoices, "PCH"},
            {BoObjectTypes.oPurchaseCreditNotes, "RPC"}, {BoObjectTypes.oPurchaseDeliveryNotes, "PDN"},
            {BoObjectTypes.oPurchaseReturns, "RPD"}, {BoObjectTypes.oPurchaseOrders, "POR"}, {BoObjectTypes.oQuotations, "QUT"}}

        Friend Sub New(ByVal pCompany As Company, ByVal pType As BoObjectTypes)
            Comp = pCompany
            ObjectType = pType
        End Sub

        Public Function GetByKey(ByVal pDocEntry As Integer) As Boolean
            Dim table As String = Tables(ObjectType)
            If Not Comp.HasTable("O" & table) Then Return False
            Header = Comp.Query("SELECT * FROM ""O" & table & """ WHERE ""DocEntry"" = @p0", pDocEntry)
            If Header.Value.Count = 0 Then Return False
            If Comp.HasTable(table & "1") Then Lines = Comp.Query("SELECT * FROM """ & table & "1"" WHERE ""DocEntry"" = @p0", pDocEntry)
            DocEntry = pDocEntry
            DocNum = CInt(Header.Value(0)(Array.IndexOf(Header.Key, "DocNum")))
            Return True
        End Function

        ''' <summary>Writes the loaded document, header row and lines, in the DI API's BOM format.</summary>
        Public Sub SaveXML(ByRef FileName As String)
            Dim xml As New XmlDocument
            Dim bo As XmlElement = xml.AppendChild(xml.CreateElement("BOM")).AppendChild(xml.CreateElement("BO"))
            bo.AppendChild(xml.CreateElement("AdmInfo")).AppendChild(xml.CreateElement("Object")).InnerText = CInt(ObjectType).ToString
            AddRows(bo.AppendChild(xml.CreateElement("Documents")), Header)
            If Lines.Key IsNot Nothing Then AddRows(bo.AppendChild(xml.CreateElement("Document_Lines")), Lines)
            xml.Save(FileName)
        End Sub

        Private Shared Sub AddRows(ByVal pParent As XmlNode, ByVal pRows As KeyValuePair(Of String(), List(Of Object())))
            For Each values As Object() In pRows.Value
                Dim row As XmlNode = pParent.AppendChild(pParent.OwnerDocument.CreateElement("row"))
                For i As Integer = 0 To pRows.Key.Length - 1
                    If Not TypeOf values(i) Is DBNull Then row.AppendChild(pParent.OwnerDocument.CreateElement(pRows.Key(i))).InnerText = values(i).ToString
                Next
            Next
        End Sub

    End Class

    Public Class SBObob

        Private ReadOnly Comp As Company

        Friend Sub New(ByVal pCompany As Company)
            Comp = pCompany
        End Sub

        ''' <summary>The key (DocEntry) of the object of that type whose KeyName column holds KeyValue.</summary>
        Public Function GetObjectKeyBySingleValue(ByVal ObjectType As BoObjectTypes, ByVal KeyName As String, ByVal KeyValue As String, ByVal Condition As BoQueryConditions) As Recordset
            Dim rs As New Recordset(Comp)
            ' Condition is not read, so the match is always an equality, while the DI API honours
            ' the condition passed to it.
            rs.Fill(Comp.Query("SELECT ""DocEntry"" FROM ""O" & Documents.Tables(ObjectType) & """ WHERE """ & KeyName.Replace("""", """""") & """ = @p0", KeyValue))
            Return rs
        End Function

    End Class

End Namespace
