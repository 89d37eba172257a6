' Adds XML persistence to the base configuration. ToXML serializes this object and edits the text
' so its root reads as a plain Configuration element. SaveToDisk writes that text to a file beside
' the executable. Deserialize reads such text back and copies only the printer name onto this
' instance.
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports PelsaTix.Config

Public Class clsConfiguration
    Inherits Config.Configuration
    ''' <summary>
    ''' Serializes the configuration object into an XML string.
    ''' </summary>
    Public Overloads Function ToXML() As String
        Dim lWriter As New StringWriter(New StringBuilder)
        Dim lXMLString As String = ""
        Dim lXMLDoc As New XmlDocument

        Try
            Dim lSerializer As New XmlSerializer(Me.GetType)
            lSerializer.Serialize(lWriter, Me)
            lXMLDoc.LoadXml(lWriter.ToString)

            ' StringWriter reports UTF-16, so InnerXml carries a utf-16 declaration, which the
            ' next line strips.
            lXMLString = lXMLDoc.InnerXml
            lXMLString = lXMLString.Replace("<?xml version=""1.0"" encoding=""utf-16""?>", "").Trim
            lXMLString = lXMLString.Replace(" xmlns=""Configuration""", "")
            lXMLString = lXMLString.Replace("clsConfiguration", "Configuration")

            Return lXMLString

        Catch ex As Exception
            ' Callers get an empty string instead of an exception.
            MsgBox("There was a problem converting the object to XML.")
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Save the configuration object to disk as an XML file
    ''' </summary>
    Public Function SaveToDisk() As String
        Dim sw As StreamWriter = Nothing
        Try
            Dim myXML As String = Me.ToXML()
            ' The fixed path DymoConfig.xml in the startup folder is overwritten on each save.
            Dim lFilename As String = Application.StartupPath & "\DymoConfig.xml"
            sw = New StreamWriter(lFilename)
            sw.AutoFlush = True
            sw.Write(myXML)
            sw.Close()
            Return "OK"

        Catch ex As Exception
            Return "ERROR: Unable to save configuration file."
        Finally
            If sw IsNot Nothing Then
                ' This also runs after the successful Close, which StreamWriter tolerates.
                sw.Close()
            End If
        End Try
    End Function

    Public Function Deserialize(ByVal pXML As String) As String
        Dim lXMLdocument As New XmlDocument()
        'XmlNodeList declares a list of nodes of an XML document 
        Dim lNodeList As XmlNodeList
        Dim lConfiguration As New PelsaTix.Config.Configuration()

        ' Malformed input throws here, outside the Try, rather than returning the error string.
        lXMLdocument.LoadXml(pXML)
        Try
            ' The first Configuration element anywhere is used, so the XML may be wrapped in other
            ' elements.
            lNodeList = lXMLdocument.GetElementsByTagName("Configuration")
            Dim memStream As Stream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(lNodeList(0).OuterXml))
            Dim objXs As New XmlSerializer(lConfiguration.GetType)

            lConfiguration = CType(objXs.Deserialize(memStream), PelsaTix.Config.Configuration)
            Me.DefaultPrinterName = lConfiguration.DefaultPrinterName

            Return "OK"

        Catch ex As Exception
            Return "ERROR: Unable to deserialize document"
        End Try
    End Function
End Class
