' Defines the shape of the configuration saved as XML: a default printer name and a nested group
' of database connection fields.
Namespace Config

    Public Class Configuration

        <System.Xml.Serialization.XmlElementAttribute("DefaultPrinterName")>
        Public DefaultPrinterName As String

        Public Class clsDatabaseConnection
            Public ServerName As String
            Public DatabaseName As String
            Public Username As String
            Public Password As String
        End Class

    End Class

End Namespace
