Imports System.Xml
Imports YasFormsLite
Imports YasFormsLite.UserControls

''' <summary>The 002 controls that need no net: text and XML, corrected numbers, scroll notices, menus.</summary>
Public Class BasicControlsTests

    ''' <summary>
    ''' ScrollSender exists because WndProc is protected: Send pushes a raw window message through
    ''' the control as if the system had sent it, and reading Handle creates the window first if it
    ''' does not exist yet.
    ''' </summary>
    Private Class ScrollSender
        Inherits ScrollObservingUserControl
        Public Sub Send(msg As Integer)
            WndProc(Message.Create(Handle, msg, IntPtr.Zero, IntPtr.Zero))
        End Sub
    End Class

    <Fact>
    Public Sub TextControlShowsAndReportsItsText()
        Dim tc As New TextControl
        Dim changes = 0
        ' Counting TextChanged shows that setting Text once raises exactly one notification and
        ' that switching ReadOnly afterwards raises none.
        AddHandler tc.TextChanged, Sub(s, e) changes += 1
        tc.Text = "net p1"
        tc.ReadOnly = True
        Assert.Equal("net p1", tc.Text)
        Assert.True(tc.ReadOnly)
        Assert.Equal(1, changes)
    End Sub

    <Fact>
    Public Sub XmlControlShowsTheDocumentIndentedAndHandsOutCopies()
        Dim xc As New XmlControl
        Dim doc As New XmlDocument
        doc.LoadXml("<pnml><net id=""n1""/></pnml>")
        xc.Document = doc
        ' The shown text is indented by two spaces per level, so the child net starts a new line
        ' with two leading spaces even though the loaded text had neither.
        Assert.Contains(Environment.NewLine & "  <net id=""n1"" />", xc.Text)
        Dim copy = xc.Document
        ' The getter hands out a copy, so emptying the returned root must leave the control's own
        ' document, checked next, with its net child and id intact.
        copy.DocumentElement.RemoveAll()
        Assert.Equal("n1", xc.Document.DocumentElement.FirstChild.Attributes("id").Value)
        ' text set as XML shows too
        xc.Text = "<pnml><net id=""n2""/></pnml>"
        ' Text assigned as XML is reformatted the same way, as the self-closing tag with a space
        ' before "/>" shows.
        Assert.Contains("<net id=""n2"" />", xc.Text)
    End Sub

    <Fact>
    Public Sub TextFormShowsItsContent()
        Using tf As New Forms.TextForm
            tf.Content = "LoLA text"
            tf.ReadOnly = True
            Assert.Equal("LoLA text", tf.Content)
            Assert.True(tf.ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub AutoScrollingTextBoxScrollsOnlyWhenTheTextDoesNotFit()
        Using f As New Form
            ' The box sits on a shown form so it has a window; at 200 by 60 pixels it holds
            ' "short" but not twenty lines.
            Dim tb As New AutoScrollingTextBox With {.Multiline = True, .Size = New Size(200, 60)}
            f.Controls.Add(tb)
            f.Show()
            tb.Text = "short"
            Assert.Equal(ScrollBars.None, tb.ScrollBars)
            tb.Text = String.Join(Environment.NewLine, Enumerable.Repeat("line", 20))
            Assert.Equal(ScrollBars.Vertical, tb.ScrollBars)
            ' one long line, wrapped, is as high as many lines
            tb.Text = String.Join(" ", Enumerable.Repeat("word", 100))
            ' HasFlag rather than equality: wrapped text needs the vertical bar, and whether a
            ' horizontal bar is also set is left open.
            Assert.True(tb.ScrollBars.HasFlag(ScrollBars.Vertical))
        End Using
    End Sub

    <Fact>
    Public Sub CorrectingDoubleTextBoxCorrectsAndTurnsRed()
        Dim tb As New CorrectingDoubleTextBox
        Dim normal = tb.ForeColor
        tb.Value = 2.5
        ' Text uses the pattern "#######0.##", at most two decimals, so 2.5 shows as "2.5".
        Assert.Equal((2.5).ToString("#######0.##"), tb.Text)
        ' Installing the corrector does not change the colour by itself; with x to max(0, x), a
        ' Value of -3 gives CorrectedValue 0, Value keeps -3, and the text turns red.
        tb.SetCorrected(Function(x) Math.Max(0, x))
        Assert.Equal(normal, tb.ForeColor)
        tb.Value = -3
        Assert.Equal(0.0, tb.CorrectedValue)
        Assert.Equal(-3.0, tb.Value)
        Assert.Equal(Color.Red, tb.ForeColor)
        ' Text that is not a number makes IsValid false.
        tb.Text = "x"
        Assert.False(tb.IsValid)
        ' With the corrector cleared, CorrectedValue follows Value, -3 here, and the normal colour
        ' returns.
        tb.SetCorrected(Nothing)
        tb.Value = -3
        Assert.Equal(-3.0, tb.CorrectedValue)
        Assert.Equal(normal, tb.ForeColor)
    End Sub

    <Fact>
    Public Sub ScrollObservingUserControlTellsTheDirection()
        Dim c As New ScrollSender
        Dim seen As New List(Of ScrollObservingUserControl.ScrollEventArgs.ScrollOrientation)
        AddHandler c.Scroll, Sub(s, e) seen.Add(e.Orientation)
        ' Per the assertion, 0x115 yields a vertical event, 0x114 a horizontal one and 0xF none,
        ' so other messages raise no Scroll.
        c.Send(&H115)
        c.Send(&H114)
        c.Send(&HF)
        Assert.Equal({ScrollObservingUserControl.ScrollEventArgs.ScrollOrientation.VerticalScroll,
                      ScrollObservingUserControl.ScrollEventArgs.ScrollOrientation.HorizontalScroll}, seen.ToArray())
    End Sub

    <Fact>
    Public Sub SeparatorsShowOnlyBetweenVisibleItems()
        Dim m As New ContextMenu
        ' "-" items are separators: one leads, two sit in a row between Open and Save, and one
        ' trails, followed by a Recent submenu holding only a separator.
        For Each t In {"-", "Open", "-", "-", "Save", "-"}
            m.MenuItems.Add(t)
        Next
        Dim empty = m.MenuItems.Add("Recent")
        empty.MenuItems.Add("-")
        Assert.True(Utilities.CorrectSeparatorVisibility(m))
        Dim shown = m.MenuItems.Cast(Of MenuItem).Select(Function(mi) mi.Visible).ToArray()
        ' The leading separator is hidden, the first of the doubled pair kept and the second
        ' hidden, the trailing one hidden, and Recent hidden since its only child is a separator;
        ' the call returns True here and False for a menu of only separators.
        Assert.Equal({False, True, True, False, True, False, False}, shown)

        ' a visible submenu is a visible item before a separator
        Dim view As New ContextMenu
        ' Add returns the new item, so Zoom goes into View's submenu; View then counts as visible,
        ' which keeps the separator before Help shown.
        view.MenuItems.Add("View").MenuItems.Add("Zoom")
        view.MenuItems.Add("-")
        view.MenuItems.Add("Help")
        Utilities.CorrectSeparatorVisibility(view)
        Assert.True(view.MenuItems(1).Visible)

        Dim onlySeparators As New ContextMenu
        onlySeparators.MenuItems.Add("-")
        Assert.False(Utilities.CorrectSeparatorVisibility(onlySeparators))
    End Sub
End Class
