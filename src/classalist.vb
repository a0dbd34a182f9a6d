''' <summary>
''' The shared pick list (globals.alist): its items, cursor and scrolling, and what the user did.
''' frm_UIListDialog and frm_UIListOptDialog draw it and feed touches and keys into the input
''' subs below, which set curpos, topitem and action.
''' </summary>
Public Class classalist
    Public Enum actionresult
        none
        quit
        selected
        held
        quitheld
        optA
        optB
    End Enum

    Public Class classitem
        Public value As String
        Public colour As Integer
        Public icon As Integer
        ''' <summary>A 50x50 picture at the right of the row (a method's id picture).</summary>
        Public idbitmap As Bitmap
        Public Sub New(ByVal value As String, ByVal colour As Integer, ByVal icon As Integer)
            Me.value = value
            Me.colour = colour
            Me.icon = icon
        End Sub
        Public Overrides Function ToString() As String
            Return value
        End Function
    End Class

    Public items As New List(Of classitem)
    Public title As String = ""
    Public curpos As Integer
    Public topitem As Integer
    Public action As actionresult
    ''' <summary>Marks the entry that was current when the list opened (radio icon on).</summary>
    Public showprevcurpos As Boolean
    Public prevcurpos As Integer
    ''' <summary>A long press on a row returns held.</summary>
    Public allowhold As Boolean
    ' The two extra buttons of frm_UIListOptDialog; key is a letter that presses them.
    Public optAtext As String = ""
    Public optAicon As Integer
    Public optAenabled As Boolean
    Public optAkey As String = ""
    Public optBtext As String = ""
    Public optBicon As Integer
    Public optBenabled As Boolean
    Public optBkey As String = ""
    ''' <summary>Rows the showing dialog has room for.</summary>
    Public rows As Integer = 7

    ''' <summary>Empties the list and sets its title; resetpos puts the cursor at the top.</summary>
    Public Sub clear(ByVal title As String, ByVal resetpos As Boolean)
        items.Clear()
        Me.title = title
        If resetpos Then
            curpos = 0
            topitem = 0
        End If
    End Sub

    ''' <summary>
    ''' Shows the list. A title or the tab-separated items given replace the current ones ("" keeps
    ''' them); newlist puts the cursor at the top; showcurrent marks the current entry. OK when an
    ''' entry was selected.
    ''' </summary>
    Public Function showdialog(ByVal title As String, ByVal tabitems As String, ByVal newlist As Boolean, ByVal showcurrent As Boolean) As DialogResult
        setlist(title, tabitems, newlist, showcurrent)
        frm_UIListDialog.ShowDialog()
        Return If(action = actionresult.selected, DialogResult.OK, DialogResult.Cancel)
    End Function

    ''' <summary>showdialog with the optA and optB buttons (frm_UIListOptDialog).</summary>
    Public Function showoptdialog(ByVal title As String, ByVal tabitems As String, ByVal newlist As Boolean, ByVal showcurrent As Boolean) As DialogResult
        setlist(title, tabitems, newlist, showcurrent)
        frm_UIListOptDialog.ShowDialog()
        Return If(action = actionresult.selected, DialogResult.OK, DialogResult.Cancel)
    End Function

    Private Sub setlist(ByVal title As String, ByVal tabitems As String, ByVal newlist As Boolean, ByVal showcurrent As Boolean)
        If title <> "" Then Me.title = title
        If tabitems <> "" Then fill(tabitems.Split(vbTab), showcurrent)
        If newlist Then
            curpos = 0
            topitem = 0
        End If
        showprevcurpos = showcurrent
    End Sub

    ''' <summary>
    ''' A list of lang.values(first) to lang.values(first + n - 1) with sel marked; sel takes the
    ''' entry selected.
    ''' </summary>
    Public Sub autolist(ByRef sel As Integer, ByVal title As String, ByVal first As Integer, ByVal n As Integer)
        Dim a(n - 1) As String
        For i As Integer = 0 To n - 1
            a(i) = lang.values(first + i)
        Next
        autolistfromarray(sel, title, a, False, True)
    End Sub

    ''' <summary>
    ''' A list of the strings given with sel current; sel takes the entry selected. hold lets a
    ''' long press return held; showcurrent marks sel.
    ''' </summary>
    Public Sub autolistfromarray(ByRef sel As Integer, ByVal title As String, ByVal list() As String, ByVal hold As Boolean, ByVal showcurrent As Boolean)
        fill(list, showcurrent)
        Me.title = title
        curpos = sel
        topitem = 0
        allowhold = hold
        showprevcurpos = showcurrent
        frm_UIListDialog.ShowDialog()
        If action = actionresult.selected Then sel = curpos
    End Sub

    ''' <summary>The items replaced by the strings given, with the radio icon when showcurrent.</summary>
    Private Sub fill(ByVal list() As String, ByVal showcurrent As Boolean)
        items.Clear()
        For Each s As String In list
            items.Add(New classitem(s, buttoncolouropt, If(showcurrent, MENUICONS_OPTOFF, 0)))
        Next
    End Sub

#Region "Input (fed by the list dialogs)"
    ''' <summary>When a dialog opens: the cursor within the list and on the screen, no action yet.</summary>
    Public Sub start(ByVal visiblerows As Integer)
        rows = visiblerows
        action = actionresult.none
        If curpos >= items.Count Then curpos = items.Count - 1
        If curpos < 0 Then curpos = 0
        prevcurpos = curpos
        If topitem > items.Count - rows Then topitem = items.Count - rows
        If topitem < 0 Then topitem = 0
        showcurpos()
    End Sub

    Private Sub showcurpos()
        If curpos < topitem Then topitem = curpos
        If curpos > topitem + rows - 1 Then topitem = curpos - rows + 1
    End Sub

    Public Sub moveup()
        If curpos > 0 Then curpos -= 1
        showcurpos()
    End Sub

    Public Sub movedown()
        If curpos < items.Count - 1 Then curpos += 1
        showcurpos()
    End Sub

    ''' <summary>Scrolls by n rows (negative up) without moving past either end; the cursor stays on the screen.</summary>
    Public Sub scroll(ByVal n As Integer)
        topitem += n
        If topitem > items.Count - rows Then topitem = items.Count - rows
        If topitem < 0 Then topitem = 0
        If curpos < topitem Then curpos = topitem
        If curpos > topitem + rows - 1 Then curpos = topitem + rows - 1
    End Sub

    ''' <summary>The item index of a row on the screen, or -1 for an empty row.</summary>
    Public Function itemat(ByVal row As Integer) As Integer
        If row < 0 Or topitem + row >= items.Count Then Return -1
        Return topitem + row
    End Function

    ''' <summary>Selects item index (a touch, Enter or a digit). False for no such item.</summary>
    Public Function choose(ByVal index As Integer) As Boolean
        If index < 0 Or index >= items.Count Then Return False
        curpos = index
        action = actionresult.selected
        Return True
    End Function

    ''' <summary>A long press on item index; True when it ends the list (allowhold).</summary>
    Public Function hold(ByVal index As Integer) As Boolean
        If Not allowhold Or index < 0 Or index >= items.Count Then Return False
        curpos = index
        action = actionresult.held
        Return True
    End Function

    ''' <summary>Quit; home (or a held Quit) also closes every menu level.</summary>
    Public Sub quit(ByVal home As Boolean)
        action = actionresult.quit
        If home Then menus.quittomeasurementdisplay = True
    End Sub

    ''' <summary>Option button 0 (A) or 1 (B); False when it is not enabled.</summary>
    Public Function opt(ByVal n As Integer) As Boolean
        If n = 0 And optAenabled Then
            action = actionresult.optA
        ElseIf n = 1 And optBenabled Then
            action = actionresult.optB
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A key on a list dialog: Up/Down move, Enter selects, 1-9 and 0 select that entry on the
    ''' screen, Escape quits (Shift: home), the option letters press the options. True when the
    ''' dialog is to close.
    ''' </summary>
    Public Function key(ByVal k As Keys, ByVal shift As Boolean, ByVal withoptions As Boolean) As Boolean
        Select Case k
            Case Keys.Up
                moveup()
            Case Keys.Down
                movedown()
            Case Keys.Enter
                Return choose(curpos)
            Case Keys.Escape
                quit(shift)
                Return True
            Case Keys.D1 To Keys.D9
                Return choose(itemat(k - Keys.D1))
            Case Keys.D0
                Return choose(itemat(9))
            Case Else
                If withoptions Then
                    If optAkey <> "" AndAlso k = Asc(optAkey.ToUpper) Then Return opt(0)
                    If optBkey <> "" AndAlso k = Asc(optBkey.ToUpper) Then Return opt(1)
                End If
        End Select
        Return False
    End Function
#End Region
End Class
