Imports System.Xml

Namespace UserControls
Public Class XmlControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows.Forms Form Designer.

        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Parses the value into a new document and shows it as indented text, as Document does.
    ''' Invalid XML makes LoadXml throw, which leaves the held document empty and the text as it was.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            _xDoc = New XmlDocument
            _xDoc.LoadXml(Value)
            MyBase.Text = textFromXml
        End Set
    End Property

    Private ReadOnly Property textFromXml() As String
        Get
            Dim sb As New System.Text.StringBuilder
            Dim xtw As New XmlTextWriter(New System.IO.StringWriter(sb))
            xtw.Formatting = Formatting.Indented
            _xDoc.WriteContentTo(xtw)
            xtw.Close()
            Return sb.ToString
        End Get
    End Property

    ''' <summary>
    ''' Both directions clone, so callers never share nodes with this control. Setting also shows
    ''' the document as indented text.
    ''' </summary>
    Public Property Document() As XmlDocument
        Get
            Return CType(_xDoc.CloneNode(True), XmlDocument)
        End Get
        Set(ByVal Value As XmlDocument)
            _xDoc = CType(Value.CloneNode(True), XmlDocument)
            MyBase.Text = textFromXml
        End Set
    End Property

    Private _xDoc As New XmlDocument

End Class
End Namespace
