Imports System.Collections.Specialized
Imports System.IO

Namespace Jalvedor.Xml

    ''' <summary>
    ''' An XmlTextWriter that writes element names through a table of abbreviations (full name to
    ''' short tag; the lookup ignores case). Names not in the table are written as they are. It is
    ''' handed to DataSet.WriteXml to write the compact files that XmlProcessor reads.
    ''' </summary>
    Public Class XmlShortWriter
        Inherits System.Xml.XmlTextWriter

        Private ReadOnly _abbreviations As StringDictionary

        Public Sub New(ByVal fileName As String, ByVal abbreviations As StringDictionary)
            MyBase.New(fileName, System.Text.Encoding.UTF8)
            _abbreviations = abbreviations
        End Sub

        Public Sub New(ByVal stream As Stream, ByVal abbreviations As StringDictionary)
            MyBase.New(stream, System.Text.Encoding.UTF8)
            _abbreviations = abbreviations
        End Sub

        Public Overrides Sub WriteStartElement(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
            If _abbreviations IsNot Nothing AndAlso localName IsNot Nothing AndAlso _abbreviations.ContainsKey(localName) Then
                localName = _abbreviations(localName)
            End If
            MyBase.WriteStartElement(prefix, localName, ns)
        End Sub

    End Class

End Namespace
