''' <summary>
''' A document type of SAP Business One: its object type, the form type of its screen and its table
''' name without the leading "O" (INV for OINV).
''' </summary>
Public Class clsDocTypeDefinition

    Public ObjType As String
    Public FormType As String
    Public TableName As String

    ''' <summary>The sales and purchase documents, keyed by object type.</summary>
    Public Shared ReadOnly DocList As New clsDocList

    Public Shared Sub LoadDocDefinition()
        DocList.Clear()
        ' Object type, form type, table: quotation, order, delivery, return, invoice, credit memo,
        ' then purchase order, goods receipt, goods return, invoice and credit memo.
        For Each definition As String In {"23 149 QUT", "17 139 RDR", "15 140 DLN", "16 180 RDN", "13 133 INV", "14 179 RIN",
                                          "22 142 POR", "20 143 PDN", "21 182 RPD", "18 141 PCH", "19 181 RPC"}
            Dim values() As String = definition.Split(" "c)
            DocList.Add(values(0), New clsDocTypeDefinition With {.ObjType = values(0), .FormType = values(1), .TableName = values(2)})
        Next
    End Sub

End Class

''' <summary>
''' The document list: an object type it doesn't hold reads as an empty definition, whose ObjType is
''' Nothing.
''' </summary>
Public Class clsDocList
    Inherits Dictionary(Of String, clsDocTypeDefinition)

    Default Public Shadows ReadOnly Property Item(ByVal pObjType As String) As clsDocTypeDefinition
        Get
            Dim definition As clsDocTypeDefinition = Nothing
            Return If(TryGetValue(pObjType, definition), definition, New clsDocTypeDefinition)
        End Get
    End Property

End Class
