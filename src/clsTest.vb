' Escapes a string for XML text by writing it through an XmlWriter into a StringBuilder.
Imports System.IO

Public Class clsTest
    Public Shared Function XmlEncode(ByVal value As String) As String
        Dim writerSettings As System.Xml.XmlWriterSettings = New System.Xml.XmlWriterSettings
        ' Fragment conformance allows bare text with no root element.
        writerSettings.ConformanceLevel = Xml.ConformanceLevel.Fragment
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        Using writer As System.Xml.XmlWriter = Xml.XmlWriter.Create(sb, writerSettings)
            writer.WriteString(value)
        End Using
        Return sb.ToString()
    End Function
End Class
