Imports System.IO
Imports System.Xml.Serialization
Namespace Global.Evdenex.Res.FileLocationHelper

''' <summary>
''' A catalogue of files that the toolbar offers (pen styles, custom tools, material folders): named groups,
''' nested to any depth, each with the files it lists. Paths are as written in the file; the callers resolve them.
''' </summary>
Public Class Catalog
    <XmlAttribute> Public Property Text As String = String.Empty
    <XmlAttribute> Public Property Icon As String = String.Empty
    <XmlAttribute> Public Property Folder As String = String.Empty
    <XmlAttribute> Public Property Hidden As Boolean
    <XmlElement("Catalog")> Public Property CatalogList As New List(Of Catalog)
    <XmlElement("Frame")> Public Property FrameDefinitionList As New List(Of FrameDefinition)
End Class

''' <summary>
''' One file of a catalogue and the window that shows it. A size left out of the file is NaN, which means unset.
''' </summary>
Public Class FrameDefinition
    <XmlAttribute> Public Property Uri As String = String.Empty
    <XmlAttribute> Public Property Title As String = String.Empty
    <XmlAttribute> Public Property Icon As String = String.Empty
    <XmlAttribute> Public Property Width As Double = Double.NaN
    <XmlAttribute> Public Property Height As Double = Double.NaN
    <XmlAttribute> Public Property MinWidth As Double = Double.NaN
    <XmlAttribute> Public Property MinHeight As Double = Double.NaN
    <XmlAttribute> Public Property MaxWidth As Double = Double.NaN
    <XmlAttribute> Public Property MaxHeight As Double = Double.NaN
    <XmlAttribute> Public Property WindowState As String = String.Empty
    <XmlAttribute> Public Property FastInput As String = String.Empty
End Class

Public NotInheritable Class LoadFiles

    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(Catalog))

    ''' <summary>
    ''' Reads a catalogue file; a file that is not a catalogue gives Nothing.
    ''' </summary>
    Public Shared Function LoadXML(path As String) As Catalog
        Using stream = File.OpenRead(path)
            Try
                Return CType(Serializer.Deserialize(stream), Catalog)
            Catch ex As InvalidOperationException
                Return Nothing
            End Try
        End Using
    End Function

    Public Shared Sub SaveXML(path As String, catalog As Catalog)
        Using stream = File.Create(path)
            Serializer.Serialize(stream, catalog)
        End Using
    End Sub

End Class
End Namespace
