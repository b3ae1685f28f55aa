' Stand-in for the maker's WinZendavexTools.XMLTool, which is not to be had: reads and writes one
' settings file laid out as <root><Section><Key>value</Key></Section></root> and saves it on
' Dispose when a value was set.
Imports System.Xml.Linq

Namespace WinZendavexTools

    Public Class XMLTool
        Implements IDisposable

        Private ReadOnly _File As String
        Private ReadOnly _Doc As XDocument
        Private _Changed As Boolean = False

        Public Sub New(File As String)
            _File = File
            _Doc = XDocument.Load(File)
        End Sub

        Public ReadOnly Property pString(Section As String, Key As String) As String
            Get
                Dim oKey As XElement = _Doc.Root.Element(Section)?.Element(Key)
                Return If(oKey Is Nothing, "", oKey.Value)
            End Get
        End Property

        Public Property pBoolean(Section As String, Key As String) As Boolean
            Get
                Dim bValue As Boolean
                Boolean.TryParse(pString(Section, Key), bValue)
                Return bValue
            End Get
            Set(value As Boolean)
                If _Doc.Root.Element(Section) Is Nothing Then _Doc.Root.Add(New XElement(Section))
                _Doc.Root.Element(Section).SetElementValue(Key, value.ToString)
                _Changed = True
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Changed Then _Doc.Save(_File)
            _Changed = False
        End Sub

    End Class

End Namespace
