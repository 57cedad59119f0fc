Imports System.Xml

''' <summary>
''' Errors kept in files: the root element is named after the exception class (ExceptionSBO,
''' ExceptionPrestataire or any other) and its Message element holds the message.
''' </summary>
Public Class Exceptions

    ''' <summary>The exception a description file holds; throws when the text is not such a file.</summary>
    Public Shared Function GetSerialisedException(ByVal pXml As String) As Exception
        Dim xml As New XmlDocument
        xml.LoadXml(pXml)
        Dim message As XmlNode = xml.DocumentElement.SelectSingleNode("Message")
        If message Is Nothing Then Throw New XmlException("Message absent de la description d'erreur")
        Select Case xml.DocumentElement.Name
            Case GetType(ExceptionSBO).Name : Return New ExceptionSBO(message.InnerText)
            Case GetType(ExceptionPrestataire).Name : Return New ExceptionPrestataire(message.InnerText)
            Case Else : Return New Exception(message.InnerText)
        End Select
    End Function

End Class

''' <summary>An error reported by SAP Business One.</summary>
Public Class ExceptionSBO
    Inherits Exception

    Public Sub New(ByVal pMessage As String)
        MyBase.New(pMessage)
    End Sub
End Class

''' <summary>An error of the EDI service provider.</summary>
Public Class ExceptionPrestataire
    Inherits Exception

    Public Sub New(ByVal pMessage As String)
        MyBase.New(pMessage)
    End Sub
End Class
