Namespace UserControls

  ''' <summary>
  ''' A derived TextBox that automatically shows scrollbars when the text content is too large
  ''' for the visible area.
  ''' </summary>
  ''' <remarks></remarks>
  Public Class AutoScrollingTextBox

    ''' <summary>
    ''' Creates a new AutoScrollingTextBox.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
      MyBase.New()

      'This call is required by the Windows Form Designer.
      Me.InitializeComponent()

      'Add any initialization after the InitializeComponent() call
      Me.reEvaluateScrollbarPresence()
    End Sub

    ''' <summary>
    ''' Hidden boxes are skipped; VisibleChanged runs this again once shown.
    ''' </summary>
    Private Sub reEvaluateScrollbarPresence()
      If Not Me.Visible Then
        Return
      End If
      Dim g As System.Drawing.Graphics = Nothing
      Try
        g = Me.CreateGraphics

        ' Trailing spaces are measured so lines ending in blanks still count toward width. NoWrap
        ' makes the width that of the longest line.
        Dim flag As System.Drawing.StringFormatFlags = System.Drawing.StringFormatFlags.MeasureTrailingSpaces
        If Me.RightToLeft = System.Windows.Forms.RightToLeft.Yes Then
          flag = flag Or System.Drawing.StringFormatFlags.DirectionRightToLeft
        End If
        If Not Me.WordWrap Then
          flag = flag Or System.Drawing.StringFormatFlags.NoWrap
        End If
        ' Wrapped text is measured at the box's client width, so a long line counts as the lines
        ' it wraps to; otherwise the layout width is unbounded.
        Dim sf As New System.Drawing.StringFormat(flag)
        Dim textSize As System.Drawing.SizeF = g.MeasureString(Me.Text, Me.Font, If(Me.WordWrap, Me.ClientSize.Width, Integer.MaxValue), sf)
        sf.Dispose()

        '10% offset for horizontal scrollbar presence (scrollbar width is system defined)
        Dim hsbpres As System.Windows.Forms.ScrollBars = System.Windows.Forms.ScrollBars.None
        ' Text 200 wide is treated as 220 against the box width. A 210-wide box therefore gets a
        ' horizontal bar.
        If (textSize.Width * 1.1 > Me.Width) Then
          hsbpres = System.Windows.Forms.ScrollBars.Horizontal
        End If

        '25% offset for vertical scrollbar presence (scrollbar width is system defined)
        Dim vsbpres As System.Windows.Forms.ScrollBars = System.Windows.Forms.ScrollBars.None
        ' Text 100 high is treated as 125, so the box needs a height of at least 125 to avoid a
        ' vertical bar.
        If (textSize.Height * 1.25 > Me.Height) Then
          vsbpres = System.Windows.Forms.ScrollBars.Vertical
        End If

        ' A TextBox shows scrollbars only when Multiline is on, so MultilineChanged re-runs this.
        ScrollBars = hsbpres Or vsbpres
      Finally
        g.Dispose()
      End Try

    End Sub

    ''' <summary>
    ''' Measured before the base raises TextChanged, so handlers already see the new ScrollBars.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(e As EventArgs)
      'precalculate if we need scrollbars
      reEvaluateScrollbarPresence()
      'call the base
      MyBase.OnTextChanged(e)
      Me.Invalidate()
    End Sub

    Private Sub AutoScrollingTextBox_MultilineChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MultilineChanged
      Me.reEvaluateScrollbarPresence()
    End Sub

    Private Sub AutoScrollingTextBox_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
      Me.reEvaluateScrollbarPresence()
    End Sub

    Private Sub AutoScrollingTextBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
      Me.reEvaluateScrollbarPresence()
    End Sub
  End Class

End Namespace
