Imports System.Globalization

''' <summary>
''' The users of the instrument, their PINs and rights, and the security settings. Members 0 to 4 are
''' fixed: 0 nobody, 1 engineer (hidden), 2 administrator, 3 calibration, 4 operator. Rows are kept in
''' the users table of CONFIG.SDF and the settings in its usersettings table.
''' </summary>
Public Class classusers
    ''' <summary>Bits of classmember.rights; the first ones equal globals RIGHTCHANGEPROD, RIGHTZERO, RIGHTSPAN and RIGHTSETUP.</summary>
    Public Enum enumrights
        changeprod = 1
        zero = 2
        cal = 4
        setup = 16
        data = 32
        power = 64
        users = 128
        method = 256
    End Enum
    ''' <summary>In the order of lang.values(73) to (76).</summary>
    Public Enum protectionlevels
        low
        med
        high_cfr
        custom
    End Enum
    ''' <summary>In the order of lang.values(77) and (78).</summary>
    Public Enum selectiontypes
        userpin
        pinonly
    End Enum
    ''' <summary>What checkpin finds for a PIN given for a member.</summary>
    Public Enum pinresults
        accepted
        refused
        lockedout
        expired
        reset
    End Enum

    Friend Const CONFIGDB As String = classconfig.CONFIGFILE
    ''' <summary>Wrong PINs in a row that lock a member out while userlockout is on.</summary>
    Public Const MAXFAILEDLOGINS As Integer = 3

    Public member As New List(Of classmember)
    Public loggedin As Integer = 0
    Public lastloggedin As Integer = 0
    Public timeloggedin As DateTime

    Public selectiontype As selectiontypes = selectiontypes.userpin
    Public pinlength As Byte = 3
    ''' <summary>Seconds of inactivity before a logout; 0 logs out after each use.</summary>
    Public keeploggedin As Integer = 300
    ''' <summary>Days a PIN stays valid; 0 for ever.</summary>
    Public maxage As Integer = 0
    ''' <summary>Minutes the last user's name is offered at the next login; 0 offers it at every login (indefinitely).</summary>
    Public rememberlastuser As Integer = 0
    Public pinresetonly As Byte = 0
    Public prohibitrecycling As Byte = 0
    Public userlockout As Byte = 0
    ''' <summary>1 shows a Change button on the PIN pad, so users can change their own PIN at login.</summary>
    Public fastchange As Byte = 1
    Public protectionlevel As protectionlevels = protectionlevels.low

    Private Shared ReadOnly settingnames() As String = {"selectiontype", "pinlength", "keeploggedin", "maxage", "rememberlastuser", "pinresetonly", "prohibitrecycling", "userlockout", "fastchange", "protectionlevel"}
    ''' <summary>The settings of the preset levels low, med and high_cfr, in the order of settingnames (the level itself left out).</summary>
    Private Shared ReadOnly presets(,) As Integer = {{0, 3, 300, 0, 0, 0, 0, 0, 1}, {0, 4, 120, 0, 60, 0, 0, 0, 1}, {0, 4, 60, 90, 0, 1, 1, 1, 0}}
    ''' <summary>The default PINs of members 2 to 4, before padding with zeros to pinlength.</summary>
    Private Shared ReadOnly defaultpins() As String = {"000", "355", "123"}

    Public Class classmember
        ''' <summary>Row key in the users table; it stays the same through renames.</summary>
        Public id As Integer = -1
        Public name As String = ""
        Public actualname As String = ""
        Public pin As String = ""
        Public prevpins(9) As String
        Public rights As Integer = 0
        Public tagid As String = ""
        Public failedlogin As Integer = 0
        Public pindate As DateTime = Now
        Public idbitmap As Bitmap
        Friend stored As Boolean = False

        Public Sub New()
            For i As Integer = 0 To 9
                prevpins(i) = ""
            Next
        End Sub

        Friend Sub New(ByVal _id As Integer, ByVal _name As String, ByVal _actualname As String, ByVal _pin As String, ByVal _rights As Integer)
            Me.New()
            id = _id : name = _name : actualname = _actualname : pin = _pin : rights = _rights
        End Sub

        ''' <summary>Writes the member's row (inserting it the first time). keepopen leaves CONFIG.SDF open.</summary>
        Public Sub save(ByVal keepopen As Boolean)
            Dim values() As Object = {name, actualname, pin, String.Join(",", prevpins), rights, tagid, failedlogin, pindate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), id}
            SQL.DB_Open(True, CONFIGDB, "")
            If stored Then
                SQL.SQL_Execute("UPDATE users SET name=@p0, actualname=@p1, pin=@p2, prevpins=@p3, rights=@p4, tagid=@p5, failedlogin=@p6, pindate=@p7 WHERE i=@p8", values)
            Else
                stored = SQL.SQL_Execute("INSERT INTO users (name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate, i) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", values) > 0
            End If
            If Not keepopen Then SQL.DB_Open(False, "", "")
        End Sub

        Public Sub copycontents(ByVal dest As classmember)
            dest.id = id : dest.name = name : dest.actualname = actualname : dest.pin = pin
            dest.prevpins = CType(prevpins.Clone, String())
            dest.rights = rights : dest.tagid = tagid : dest.failedlogin = failedlogin
            dest.pindate = pindate : dest.idbitmap = idbitmap : dest.stored = stored
        End Sub

        Public Function different(ByVal o As classmember) As Boolean
            Return name <> o.name Or actualname <> o.actualname Or pin <> o.pin Or String.Join(",", prevpins) <> String.Join(",", o.prevpins) _
                Or rights <> o.rights Or tagid <> o.tagid Or failedlogin <> o.failedlogin Or pindate <> o.pindate
        End Function
    End Class

    Public Sub New()
        Dim all As Integer = 0
        For Each r As Integer In [Enum].GetValues(GetType(enumrights))
            all = all Or r
        Next
        member.Add(New classmember(0, "none", "-", "", 0))
        member.Add(New classmember(1, "engineer", "Engineer", "951", all))
        member.Add(New classmember(2, "administrator", "Administrator", defaultpins(0), all))
        member.Add(New classmember(3, "calibration", "Calibration", defaultpins(1), enumrights.changeprod Or enumrights.zero Or enumrights.cal Or enumrights.method Or enumrights.data Or enumrights.power))
        member.Add(New classmember(4, "operator", "Operator", defaultpins(2), enumrights.changeprod Or enumrights.zero Or enumrights.data Or enumrights.power))
    End Sub

    ''' <summary>A PIN of zeros: a role whose PIN is this needs no login (member 2 with it turns login off).</summary>
    Public ReadOnly Property disablingpin() As String
        Get
            Return New String("0"c, pinlength)
        End Get
    End Property

#Region "Storage"
    Public Sub loadfromdatabase()
        Dim rows As List(Of String())
        SQL.DB_Open(True, CONFIGDB, "")
        rows = SQL.SQL_Query("SELECT i, name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate FROM users ORDER BY i")
        If rows IsNot Nothing AndAlso rows.Count >= 5 Then
            member.Clear()
            For Each r As String() In rows
                Dim m As New classmember(CInt(r(0)), r(1) & "", r(2) & "", r(3) & "", CInt(Val(r(5))))
                Dim p() As String = (r(4) & "").Split(","c)
                For i As Integer = 0 To Math.Min(9, p.Length - 1)
                    m.prevpins(i) = p(i)
                Next
                m.tagid = r(6) & ""
                m.failedlogin = CInt(Val(r(7)))
                If Not DateTime.TryParseExact(r(8) & "", "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, m.pindate) Then m.pindate = DateTime.MinValue
                m.stored = True
                member.Add(m)
            Next
        End If
        rows = SQL.SQL_Query("SELECT lookup, value FROM usersettings")
        If rows IsNot Nothing Then
            For Each r As String() In rows
                setsetting(Array.IndexOf(settingnames, r(0)), CInt(Val(r(1))))
            Next
        End If
        SQL.DB_Open(False, "", "")
    End Sub

    Public Sub savesettingtodatabase()
        SQL.DB_Open(True, CONFIGDB, "")
        For i As Integer = 0 To settingnames.Length - 1
            SQL.SQL_Execute("UPDATE usersettings SET value=@p0 WHERE lookup=@p1", getsetting(i).ToString, settingnames(i))
        Next
        SQL.DB_Open(False, "", "")
    End Sub

    Private Function getsetting(ByVal i As Integer) As Integer
        Select Case i
            Case 0 : Return selectiontype
            Case 1 : Return pinlength
            Case 2 : Return keeploggedin
            Case 3 : Return maxage
            Case 4 : Return rememberlastuser
            Case 5 : Return pinresetonly
            Case 6 : Return prohibitrecycling
            Case 7 : Return userlockout
            Case 8 : Return fastchange
            Case Else : Return protectionlevel
        End Select
    End Function

    Private Sub setsetting(ByVal i As Integer, ByVal v As Integer)
        Select Case i
            Case 0 : selectiontype = v
            Case 1 : pinlength = v
            Case 2 : keeploggedin = v
            Case 3 : maxage = v
            Case 4 : rememberlastuser = v
            Case 5 : pinresetonly = v
            Case 6 : prohibitrecycling = v
            Case 7 : userlockout = v
            Case 8 : fastchange = v
            Case 9 : protectionlevel = v
        End Select
    End Sub

    Public Sub settingscopycontents(ByVal dest As classusers)
        For i As Integer = 0 To settingnames.Length - 1
            dest.setsetting(i, getsetting(i))
        Next
    End Sub

    Public Function settingsdifferent(ByVal o As classusers) As Boolean
        For i As Integer = 0 To settingnames.Length - 1
            If getsetting(i) <> o.getsetting(i) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Applies the settings of the chosen preset level. When that changes the PIN length, members 2 to
    ''' 4 get their default PINs again (padded with zeros) and every added user is removed.
    ''' </summary>
    Public Sub setpresetprotectionlevel()
        If protectionlevel = protectionlevels.custom Then Exit Sub
        Dim oldlength As Byte = pinlength
        For i As Integer = 0 To presets.GetUpperBound(1)
            setsetting(i, presets(protectionlevel, i))
        Next
        If pinlength <> oldlength Then
            For i As Integer = 2 To 4
                member(i).pin = New String("0"c, pinlength - 3) & defaultpins(i - 2)
                member(i).pindate = Now
                member(i).save(False)
            Next
            Do Until member.Count <= 5
                remove(member(5).name)
            Loop
        End If
    End Sub
#End Region

#Region "Members"
    ''' <summary>Adds a member under a new row key and stores it.</summary>
    Public Sub add(ByVal m As classmember)
        Dim newid As Integer = 0
        For Each u As classmember In member
            newid = Math.Max(newid, u.id + 1)
        Next
        m.id = newid
        m.stored = False
        member.Add(m)
        m.save(False)
    End Sub

    Public Sub remove(ByVal name As String)
        Dim i As Integer = finduser(name)
        If i < 5 Then Exit Sub
        SQL.DB_Open(True, CONFIGDB, "")
        SQL.SQL_Execute("DELETE FROM users WHERE i=@p0", member(i).id)
        SQL.DB_Open(False, "", "")
        member.RemoveAt(i)
        If loggedin = i Then loggedin = USER_NOTLOGGEDIN Else If loggedin > i Then loggedin -= 1
        If lastloggedin >= i Then lastloggedin = 0
    End Sub

    ''' <summary>The index of the member with this login name (not member 0), or 0.</summary>
    Public Function finduser(ByVal name As String) As Integer
        For i As Integer = 1 To member.Count - 1
            If String.Compare(member(i).name, name, True) = 0 Then Return i
        Next
        Return 0
    End Function

    ''' <summary>0 when no member other than skipindex has this name, else one more than that member's index.</summary>
    Public Function duplicatename(ByVal name As String, ByVal skipindex As Integer) As Integer
        For i As Integer = 0 To member.Count - 1
            If i <> skipindex And String.Compare(member(i).name, name, True) = 0 Then Return i + 1
        Next
        Return 0
    End Function

    Public Function duplicateactualname(ByVal actualname As String, ByVal skipindex As Integer) As Integer
        For i As Integer = 0 To member.Count - 1
            If i <> skipindex And String.Compare(member(i).actualname, actualname, True) = 0 Then Return i + 1
        Next
        Return 0
    End Function

    ''' <summary>index becomes one more than the index of the member holding the tag, or 0.</summary>
    Public Sub findtagid(ByVal tag As String, ByRef index As Integer)
        index = 0
        If tag = "" Then Exit Sub
        For i As Integer = 0 To member.Count - 1
            If member(i).tagid = tag Then
                index = i + 1
                Exit Sub
            End If
        Next
    End Sub
#End Region

#Region "PINs and login"
    ''' <summary>
    ''' Checks a PIN given for member index and applies the rules: an empty (reset) PIN must be replaced
    ''' (which also ends a lockout), a member locked out by userlockout (the engineer never is) is
    ''' refused, a PIN older than maxage days must be replaced, and with userlockout on each wrong
    ''' PIN counts towards the lockout. failedlogin is changed, not saved.
    ''' </summary>
    Public Function checkpin(ByVal index As Integer, ByVal pin As String) As pinresults
        If index < 1 Or index >= member.Count Then Return pinresults.refused
        With member(index)
            If .pin = "" Then Return pinresults.reset
            If userlockout <> 0 And index <> USER_ENGINEER And .failedlogin >= MAXFAILEDLOGINS Then Return pinresults.lockedout
            If pin <> .pin Then
                If userlockout <> 0 Then .failedlogin += 1
                Return pinresults.refused
            End If
            .failedlogin = 0
            If maxage > 0 And Now > .pindate.AddDays(maxage) Then Return pinresults.expired
        End With
        Return pinresults.accepted
    End Function

    ''' <summary>
    ''' Checks a new PIN for member index (member.Count for a user not yet added). Returns 0 if it may
    ''' be used, else the lang.dialogs index of the reason.
    ''' </summary>
    Public Function checknewpin(ByVal index As Integer, ByVal pin As String, ByVal again As String) As Integer
        If pin.Length <> pinlength Then Return 656
        If pin <> again Then Return 643
        If selectiontype = selectiontypes.pinonly Then
            For i As Integer = 1 To member.Count - 1
                If i <> index And member(i).pin = pin Then Return 644
            Next
        End If
        If prohibitrecycling <> 0 And index < member.Count Then
            If member(index).pin = pin Or Array.IndexOf(member(index).prevpins, pin) >= 0 Then Return 645
        End If
        Return 0
    End Function

    ''' <summary>Gives member index a new PIN, keeping the old one in prevpins, and clears its lockout.</summary>
    Public Sub setnewpin(ByVal index As Integer, ByVal pin As String)
        With member(index)
            If .pin <> "" Then
                For i As Integer = 9 To 1 Step -1
                    .prevpins(i) = .prevpins(i - 1)
                Next
                .prevpins(0) = .pin
            End If
            .pin = pin
            .pindate = Now
            .failedlogin = 0
        End With
    End Sub

    ''' <summary>
    ''' Asks for a new PIN twice (after the current one when checkold) for member index and checks it.
    ''' pin is set only when the new PIN is accepted.
    ''' </summary>
    Public Function enterpin(ByRef pin As String, ByVal index As Integer, ByVal title As String, ByVal checkold As Boolean) As Boolean
        Dim newpin As String = ""
        Dim again As String = ""
        Dim reason As Integer
        If checkold Then
            If passwordEntry(again, title, lang.dialogs(649), pinlength, False, False) = frm_UIPasswordEntry.passwordentryresult.quit Then Return False
            If again <> member(index).pin Then Return refuse(640)
        End If
        If passwordEntry(newpin, title, lang.dialogs(655), pinlength, False, False) = frm_UIPasswordEntry.passwordentryresult.quit Then Return False
        again = ""
        If passwordEntry(again, title, lang.dialogs(647), pinlength, False, False) = frm_UIPasswordEntry.passwordentryresult.quit Then Return False
        reason = checknewpin(index, newpin, again)
        If reason <> 0 Then Return refuse(reason)
        pin = newpin
        Return True
    End Function

    ''' <summary>A new PIN for member index from the setup screen, stored in the member (the caller saves it).</summary>
    Public Sub changepin(ByVal index As Integer)
        Dim newpin As String = ""
        If enterpin(newpin, index, lang.names(59), False) Then
            setnewpin(index, newpin)
            syslog.add(classsyslog.types.security_changes, "User " & member(index).name & " pin changed.")
        End If
    End Sub

    Private Function refuse(ByVal dialog As Integer) As Boolean
        msgpopup.showdialog(lang.dialogs(9), String.Format(lang.dialogs(dialog), pinlength), lang.keyrefs(1) + ",,,", globalicons.stop, False, False, False)
        Return False
    End Function

    ''' <summary>
    ''' Asks who is there (the name through alphain in userpin mode, then the PIN; a tag read on either
    ''' screen also logs its holder in) and logs the member in. Returns True when someone is logged in;
    ''' a session already running counts, unless login is turned off by member 2's PIN.
    ''' </summary>
    Public Function login(ByVal title As String) As Boolean
        Dim index As Integer = 0
        Dim pin As String = ""
        Dim entry As frm_UIPasswordEntry.passwordentryresult
        Dim mustchange As Boolean = False
        If loggedin <> USER_NOTLOGGEDIN And member(2).pin <> disablingpin Then Return True
        If selectiontype = selectiontypes.userpin Then
            alphain.title = title
            alphain.caption = lang.names(160) & ":"
            alphain.lcase = True
            alphain.allowcase = False
            alphain.maxtextlen = 14
            alphain.text = ""
            If lastloggedin > 1 And lastloggedin < member.Count Then
                ' 0 remembers the last user indefinitely.
                If rememberlastuser = 0 OrElse Now < timeloggedin.AddMinutes(rememberlastuser) Then alphain.text = member(lastloggedin).name
            End If
            alphain.allowrfid = True
            alphain.showdialog()
            alphain.allowrfid = False
            If alphain.action = classalphain.alphainaction.quit Then Return False
            If alphain.loggedinrfid Then Return loginsucceeded(loggedin, "RFID tag")
            index = finduser(alphain.text)
        End If
        entry = passwordEntry(pin, title, lang.dialogs(648), pinlength, fastchange <> 0, True)
        If entry = frm_UIPasswordEntry.passwordentryresult.quit Then Return False
        If frm_UIPasswordEntry.loggedinrfid Then Return loginsucceeded(loggedin, "RFID tag")
        If selectiontype = selectiontypes.pinonly Then
            For i As Integer = member.Count - 1 To 1 Step -1
                If member(i).pin = pin And pin <> "" Then index = i
            Next
        End If
        Select Case checkpin(index, pin)
            Case pinresults.refused
                If index > 0 Then member(index).save(False)
                syslog.add(classsyslog.types.login, "Failed login as " & If(index > 0, member(index).name, "unknown user") & ".")
                If index > 0 AndAlso userlockout <> 0 AndAlso member(index).failedlogin = MAXFAILEDLOGINS AndAlso index <> USER_ENGINEER Then
                    syslog.add(classsyslog.types.login, "User " & member(index).name & " locked out.")
                End If
                Return refuse(640)
            Case pinresults.lockedout
                syslog.add(classsyslog.types.login, "Login refused, user " & member(index).name & " is locked out.")
                Return refuse(641)
            Case pinresults.expired
                refuse(642)
                mustchange = True
            Case pinresults.reset
                mustchange = True
            Case Else
                mustchange = (entry = frm_UIPasswordEntry.passwordentryresult.change)
        End Select
        If mustchange Then
            If Not enterpin(pin, index, title, False) Then Return False
            setnewpin(index, pin)
            syslog.add(classsyslog.types.security_changes, "User " & member(index).name & " pin changed.")
        End If
        member(index).save(False)
        Return loginsucceeded(index, "PIN")
    End Function

    Private Function loginsucceeded(ByVal index As Integer, ByVal how As String) As Boolean
        loggedin = index
        timeloggedin = Now
        lastloggedin = index
        If member(index).failedlogin <> 0 Then
            member(index).failedlogin = 0
            member(index).save(False)
        End If
        syslog.add(classsyslog.types.login, "User " & member(index).name & " logged in (" & how & ").")
        Return True
    End Function
#End Region
End Class
