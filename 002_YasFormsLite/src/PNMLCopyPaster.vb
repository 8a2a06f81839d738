' A component a form can place on its designer surface to copy and paste nets through the
' clipboard. Each call is forwarded to the CopyPaste module, and the only state it adds is the
' image scale.
Option Explicit On

Imports System.Drawing.Imaging
Imports PNML
Imports PNMLImaging
Imports System.Resources
Imports PNMLIO
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel

Public Class PNMLCopyPaster
    Inherits Component

    Private components As IContainer

    Public Sub New(ByVal Container As IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Read on each CopyAsImage call, so a change applies to the next copy.
    ''' </summary>
    Private _scale As Single = 1.0

    Public Property Scale() As Single
        Get
            Return _scale
        End Get
        Set(ByVal Value As Single)
            _scale = Value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing document is ignored without touching the clipboard.
    ''' </summary>
    Public Sub Copy(ByVal doc As PNMLDocument)
        CopyPNMLDocument(doc)
    End Sub


    Public Sub CopyAsImage(ByVal net As PNMLNet, ByVal asUmlAd As Boolean)
        CopyPaste.CopyAsImage(net, asUmlAd, Scale)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the clipboard holds no readable PNML XML.
    ''' </summary>
    Public Function Copied() As PNMLDocument
        Return CopyPaste.PNMLDocumentToPaste()
    End Function
End Class
