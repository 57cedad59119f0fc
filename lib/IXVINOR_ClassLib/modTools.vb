Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Local settings of this machine's user, and file reading.
''' </summary>
Public Module modTools

    ''' <summary>The settings file, in the user's local application data.</summary>
    Private ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "IXVINOR", "settings.xml")
        End Get
    End Property

    Private Function LoadSettingsFile() As XmlDocument
        Dim xml As New XmlDocument
        If File.Exists(SettingsFile) Then xml.Load(SettingsFile) Else xml.AppendChild(xml.CreateElement("settings"))
        Return xml
    End Function

    Private Function FindSetting(ByVal pXml As XmlDocument, ByVal pApp As String, ByVal pSection As String, ByVal pKey As String) As XmlElement
        For Each setting As XmlElement In pXml.DocumentElement.ChildNodes
            If setting.GetAttribute("app") = pApp AndAlso setting.GetAttribute("section") = pSection AndAlso setting.GetAttribute("key") = pKey Then Return setting
        Next
        Return Nothing
    End Function

    ''' <summary>The value kept for the application, section and key, or pDefault.</summary>
    Public Function LocalGetSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, Optional ByVal pDefault As Object = "") As String
        Dim setting As XmlElement = FindSetting(LoadSettingsFile(), pApp, pSection, pKey)
        Return If(setting Is Nothing, CStr(pDefault), setting.InnerText)
    End Function

    Public Sub LocalSaveSetting(ByVal pApp As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As Object)
        Dim xml As XmlDocument = LoadSettingsFile()
        Dim setting As XmlElement = FindSetting(xml, pApp, pSection, pKey)
        If setting Is Nothing Then
            setting = xml.DocumentElement.AppendChild(xml.CreateElement("setting"))
            setting.SetAttribute("app", pApp)
            setting.SetAttribute("section", pSection)
            setting.SetAttribute("key", pKey)
        End If
        setting.InnerText = CStr(pValue)
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
        xml.Save(SettingsFile)
    End Sub

    ''' <summary>
    ''' Reads a whole text file. pLock keeps others from writing it meanwhile; without pThrowErrors a
    ''' failure gives ""; pEncoding (UTF-8 when Nothing) gives way to the file's byte order mark when
    ''' pDetectEncoding is set.
    ''' </summary>
    Public Function FileRead(ByVal pPath As String, ByVal pLock As Boolean, ByVal pThrowErrors As Boolean, ByVal pEncoding As Encoding, ByVal pDetectEncoding As Boolean) As String
        Try
            Using stream As New FileStream(pPath, FileMode.Open, FileAccess.Read, If(pLock, FileShare.Read, FileShare.ReadWrite)),
                  reader As New StreamReader(stream, If(pEncoding, Encoding.UTF8), pDetectEncoding)
                Return reader.ReadToEnd()
            End Using
        Catch ex As Exception When Not pThrowErrors
            Return ""
        End Try
    End Function

End Module
