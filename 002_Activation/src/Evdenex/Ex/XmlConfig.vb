Imports System.IO
Imports System.Xml
Namespace Global.Evdenex.Ex
''' <summary>
''' Settings kept in an XML file, one child element of the root per key, holding the value as text.
''' Commit writes the document back to the file it was opened from or last saved to.
''' </summary>
Public Class XmlConfig
    Implements IDisposable

    Private _document As XDocument
    Private _fileName As String

    ''' <summary>
    ''' Opens the file; a missing file throws unless create is True, and a file that is not XML throws.
    ''' </summary>
    Public Sub New(fileName As String, create As Boolean)
        _fileName = fileName
        If create AndAlso Not File.Exists(fileName) Then
            _document = XDocument.Parse("<Settings />")
        Else
            _document = XDocument.Load(fileName)
        End If
    End Sub

    Public Sub New(xml As String)
        _document = XDocument.Parse(xml)
    End Sub

    Public ReadOnly Property Settings(key As String) As XmlSetting
        Get
            Return New XmlSetting(_document.Root, XmlConvert.EncodeLocalName(key))
        End Get
    End Property

    Public Sub Save(fileName As String)
        _fileName = fileName
        Commit()
    End Sub

    Public Sub Commit()
        If _fileName IsNot Nothing Then
            _document.Save(_fileName)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _document = Nothing
    End Sub
End Class

''' <summary>
''' One key of an XmlConfig; an absent key reads as an empty string and is added when set.
''' </summary>
Public Class XmlSetting
    Private ReadOnly _root As XElement
    Private ReadOnly _name As String

    Friend Sub New(root As XElement, name As String)
        _root = root
        _name = name
    End Sub

    Public Property Value As String
        Get
            Dim element = _root.Element(_name)
            Return If(element Is Nothing, String.Empty, element.Value)
        End Get
        Set(value As String)
            _root.SetElementValue(_name, If(value, String.Empty))
        End Set
    End Property
End Class
End Namespace
