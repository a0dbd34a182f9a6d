''' <summary>
''' Pairs an RFID tag with member userindex: waits for a tag on the reader, refuses one that another
''' member holds (notunique), else stores it in the member (pairsuccessful). Quit or Home leave it
''' unchanged (none).
''' </summary>
Public Class frmMenuSetupUsersUserPairRFID
    Inherits frm_UIMenuTemplate

    Public Enum results
        none
        pairsuccessful
        notunique
    End Enum

    Public userindex As Integer
    Public result As results
    Private WithEvents timerRFID As New Timer

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        If init Then
            result = results.none
            ' Clears the reader before polling begins on Load, so that only a tag presented while
            ' this screen is open gets paired.
            ftdi.PurgeRFID(ftdi_rfid_handle)
            timerRFID.Interval = 250
            timerRFID.Enabled = True
        End If
        menus.title = lang.names(168) & ": " & users.member(userindex).name
        menus.item(0).setup(lang.dialogs(646), classmenu.menuflags.disabled, "", 0)
        ' The value shows whether the member already has a tag: CInt(True) is -1, so an empty
        ' tagid gives lang.values(79) and any other tagid gives lang.values(80).
        menus.item(1).setup(lang.names(168), classmenu.menuflags.value Or classmenu.menuflags.disabled, lang.values(79 + Math.Abs(CInt(users.member(userindex).tagid <> ""))), 0)
        menus.count = 2
        globalheadericon = globalicons.settings
    End Sub

    Private Sub frmMenuSetupUsersUserPairRFID_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerRFID.Enabled = False
    End Sub

    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerRFID.Tick
        Dim tag As String = ""
        Dim holder As Integer = 0
        ' The timer is stopped during the read so that a slow read cannot overlap the next tick.
        ' It is restarted only when no tag was read, because a read tag always closes the dialog.
        timerRFID.Enabled = False
        If ftdi.ReadRFID(ftdi_rfid_handle, tag) Then
            users.findtagid(tag, holder)
            ' holder is 1-based and 0 means no member holds the tag, so holder - 1 is compared
            ' with userindex. A tag that this member already holds is not refused; it is stored
            ' and saved again.
            If holder > 0 And holder - 1 <> userindex Then
                result = results.notunique
            Else
                users.member(userindex).tagid = tag
                users.member(userindex).save(False)
                syslog.add(classsyslog.types.security_changes, "User " & users.member(userindex).name & " RFID tag paired.")
                result = results.pairsuccessful
            End If
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            timerRFID.Enabled = True
        End If
    End Sub
End Class
