Public Module Utilities

    ''' <summary>
    ''' Hides separators that have no visible item before them and submenus that end up empty.
    ''' Returns whether m still shows any separator or visible item.
    ''' </summary>
    Public Function CorrectSeparatorVisibility(ByVal m As Menu) As Boolean
        'separators: invisible unless visible items immediately surround them
        'submenus: invisible if empty
        'menus: return whether you contain any menuitems (that are, after correcting recursively, visible).
        'visible items toggle visibility of separators
        Dim contained As Boolean = False
        ' Starting at True hides a leading separator. After a separator is shown, a separator
        ' right after it is hidden too.
        Dim prevIsVisible As Boolean = True

        For Each mi As MenuItem In m.MenuItems
            If mi.IsParent Then
                Dim containingContent As Boolean = CorrectSeparatorVisibility(mi)
                mi.Visible = containingContent
                If containingContent Then prevIsVisible = False
                contained = contained Or containingContent
            ElseIf mi.Text = "-" Then
                If prevIsVisible Then
                    mi.Visible = False
                Else
                    mi.Visible = True
                    prevIsVisible = True
                    contained = True
                End If
            Else
                If mi.Visible Then
                    prevIsVisible = False
                    contained = True
                End If
            End If
        Next mi

        ' Hides trailing separators, scanning back from the end to the last visible item.
        For mid As Integer = m.MenuItems.Count - 1 To 0 Step -1
            Dim _mi As MenuItem = m.MenuItems(mid)
            If _mi.Text = "-" Then
                _mi.Visible = False
            ElseIf _mi.Visible Then
                Exit For
            End If
        Next mid

        Return contained
    End Function

End Module
