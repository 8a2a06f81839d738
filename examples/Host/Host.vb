''' <summary>
''' A host for the parts: opens the net named on the command line and shows its page hierarchy
''' beside the token-game panel, where the user views the net and plays it.
''' </summary>
Public Module Host
    <STAThread>
    Public Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Dim doc = New YasFormsLite.PNMLOpener().Open(If(args.Length > 0, args(0), ""), False, True)
        If doc Is Nothing Then
            Return
        End If

        Dim panel As New YasFormsLite.UserControls.DiagramManualGamePanel With {.Dock = DockStyle.Fill}
        Dim tree As New YasFormsPlus.UserControls.NetTree With {.Dock = DockStyle.Left, .Width = 180}
        Dim window As New Form With {.Text = doc.Name, .Size = New Size(1150, 650)}
        window.Controls.Add(panel)
        window.Controls.Add(tree)

        panel.DiagramViewer.Initialize(doc.ContentAsSelection)
        tree.SetNet(doc)
        tree.SetNetSelector(AddressOf panel.DiagramViewer.TryFocus)
        Application.Run(window)
    End Sub
End Module
