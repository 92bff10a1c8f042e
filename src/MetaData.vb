Imports System.IO
Imports System.util
Imports iTextSharp.text.xml.xmp

''' <summary>
''' The document information that the user gave, for the info dictionary and the XMP packet.
''' </summary>
Class MetaData

    Public Title As String
    Public Author As String
    Public Subject As String
    Public Keywords As String

    ''' <summary>
    ''' The entries that were given, as PdfStamper.MoreInfo takes them.
    ''' </summary>
    Function getMetaData() As INullValueDictionary(Of String, String)
        Dim info As New NullValueDictionary(Of String, String)
        For Each entry In {("Title", Title), ("Author", Author), ("Subject", Subject), ("Keywords", Keywords)}
            If entry.Item2 IsNot Nothing Then
                info(entry.Item1) = entry.Item2
            End If
        Next
        Return info
    End Function

    ''' <summary>
    ''' The same entries as an XMP packet, for PdfStamper.XmpMetadata.
    ''' </summary>
    Function getStreamedMetaData() As Byte()
        Dim stream As New MemoryStream
        Dim xmp As New XmpWriter(stream, getMetaData())
        xmp.Close()
        Return stream.ToArray()
    End Function

End Class
