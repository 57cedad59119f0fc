''' <summary>
''' The file types the add-on knows.
''' </summary>
Public Class clsFormatTypeDefinition

    Public Shared ReadOnly FileTypes As New List(Of clsFileFormatType) From {New clsFileFormatXML}

End Class
