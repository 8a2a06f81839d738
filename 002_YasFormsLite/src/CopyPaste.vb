' Moves Petri nets between this program and the Windows clipboard, either as PNML XML text under
' the "text/xml" format or as a bitmap plus an enhanced metafile. Copying clones the net, shifts
' its origins to the top left and exports it to a string. Pasting reads that string back, imports
' it and shifts its origins to the center, so the two shifts work as a pair. Clipboard and
' conversion failures are swallowed and show up only as an empty data object, an unchanged
' clipboard or a Nothing result.
Option Explicit On

Imports System.Drawing.Imaging
Imports PNML
Imports PNMLImaging
Imports System.Text
Imports System.Xml
Imports PNMLIO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

Public Module CopyPaste
    ''' <summary>
    ''' Both the copy and the paste paths store and look up their data by this format's name.
    ''' </summary>
    Public XmlDataFormat As DataFormats.Format = DataFormats.GetFormat("text/xml")

    Public Function PNMLDataObject(ByVal net As PNMLNet) As DataObject
        Dim dobj As New DataObject
        Dim xml As New StringBuilder
        Try
            ' The clone keeps the origin shift below from changing the caller's net.
            Dim shifted = CType(net.Clone(), PNMLDocument) ' need a copy anyway
            shifted.ShiftOriginsToLeftTop()
            PNMLIO.PNMLIO.Export(shifted, PNMLIO.PNMLIO.XmlStringWriter(xml), Nothing)
        Catch ex As Exception
            ' ignore it -- we will return an empty data object
        End Try
        ' autoConvert is False, so the XML is offered only under this format name.
        dobj.SetData(XmlDataFormat.Name, False, xml.ToString())

        Return dobj
    End Function

    Public Function PNMLDocFromDataObject(ByVal dataObj As IDataObject) As PNMLDocument

        If Not dataObj.GetDataPresent(XmlDataFormat.Name) Then
            Return Nothing
        End If

        Try
            Static doc As PNMLDocument = Nothing
            Dim s As String = dataObj.GetData(XmlDataFormat.Name).ToString
            Try
                doc = PNMLIO.PNMLIO.Import(PNMLIO.PNMLIO.XmlStringReader(s, True), Nothing)
            Catch ex As Exception
                Return Nothing
            End Try
            ' Pairs with the ShiftOriginsToLeftTop done when copying.
            doc.ShiftOriginsToCenter()
            Return doc
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub CopyPNMLDocument(ByVal doc As PNMLDocument)
        If doc Is Nothing Then
            Return
        End If

        Try
            Dim dataObj = PNMLDataObject(doc)
            Clipboard.SetDataObject(dataObj)
        Catch ex As Exception
            ' ignore it
        End Try
    End Sub

    Public Sub CopyAsImage(ByVal net As PNMLNet, ByVal asUmlAd As Boolean, ByVal scale As Single)
        Dim bmp As Bitmap = Imager.BitmapWithNet(net, asUmlAd, scale)
        Dim dobj = New DataObject()

        If Not bmp Is Nothing Then
            dobj.SetData(DataFormats.Bitmap, True, bmp)
        End If
        Dim mf As Metafile = Imager.MetaFileWithNet(net, asUmlAd, scale)
        If Not mf Is Nothing Then
            dobj.SetData(DataFormats.EnhancedMetafile, True, mf)
        End If

        ' When neither image could be made, the clipboard is left as it was.
        If bmp Is Nothing AndAlso mf Is Nothing Then
            Return
        End If

        Try
            Clipboard.SetDataObject(dobj)
        Catch ex As Exception
            ' ignore it
        End Try
    End Sub

    Public Function PNMLDocumentToPaste() As PNMLDocument
        Dim iData As IDataObject
        Try
            ' Reading the clipboard can fail while another process holds it; every exception type
            ' here ends in Nothing.
            iData = Clipboard.GetDataObject
        Catch ex As SerializationException
            Return Nothing
        Catch ex As ExternalException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

        If iData Is Nothing OrElse Not iData.GetDataPresent(XmlDataFormat.Name) Then
            Return Nothing
        End If

        Return PNMLDocFromDataObject(iData)
    End Function
End Module
