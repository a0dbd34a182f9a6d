Imports System.IO
''' <summary>
''' Data menu: saved results, system log, export of the local PDF files to the USB stick (only
''' while pdfoutput.localfilesavailable) and a backup of the memory to the USB stick.
''' </summary>
Public Class frmMenuData
    Inherits frm_UIMenuTemplate

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.titles(55)
        menus.item(0).setup(lang.names(13), 0, "", 0)
        menus.item(1).setup(lang.names(196), 0, "", 0)
        ' Flag 4 greys the row out when there is nothing to export.
        menus.item(2).setup(lang.names(688), If(pdfoutput.localfilesavailable, 0, classmenu.menuflags.disabled), "", 0)
        menus.item(3).setup(lang.names(689), 0, "", 0)
        menus.count = 4
        globalheadericon = MENUICONS_DATA
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Select Case name
            Case lang.names(13)
                frmMenuDataSaved.ShowDialog()
            Case lang.names(196)
                frmMenuDataSyslog.ShowDialog()
            Case lang.names(688)
                If pdfoutput.localfilesavailable Then exportpdffiles()
            Case lang.names(689)
                backupmemory()
        End Select
    End Sub

    ''' <summary>
    ''' The USB stick's root folder, or "" after the message for no stick or more than one.
    ''' </summary>
    Private Function usbroot() As String
        Dim root As String = ""
        Select Case usbdisk.noofusbdisks(True)
            Case 0
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), "", 1, False, False, False)
            Case 1
                If Not usbdisk.singleusbdiskname(root) Then root = ""
            Case Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), "", 1, False, False, False)
        End Select
        Return root
    End Function

    ''' <summary>
    ''' Copies User\PDFs\year\month\*.pdf to serialno\PDF Files\year\month on the stick.
    ''' </summary>
    Private Sub exportpdffiles()
        Dim root As String = usbroot()
        If root = "" Then Exit Sub
        Dim source As New DirectoryInfo("\SDMemory\ADP600\User\PDFs")
        Dim target As String = root & "\" & instrument.serialno & "\PDF Files\"
        Dim count As Integer = 0
        Try
            For Each yeardir As DirectoryInfo In source.GetDirectories
                For Each monthdir As DirectoryInfo In yeardir.GetDirectories
                    Dim files() As FileInfo = monthdir.GetFiles("*.pdf")
                    If files.Length > 0 Then Directory.CreateDirectory(target & yeardir.Name & "\" & monthdir.Name)
                    For Each f As FileInfo In files
                        f.CopyTo(target & yeardir.Name & "\" & monthdir.Name & "\" & f.Name, True)
                        count += 1
                    Next
                Next
            Next
            syslog.add(classsyslog.types.LOGENTRY_INFO, "PDF files exported to USB. (" & count.ToString & " files)")
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(687), lang.keyrefs(16), 2, False, False, False)
        Catch ex As Exception
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), "", globalicons.stop, False, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Backs the memory up under a name (default yyMMdd-HHmmss) to serialno\Backups on the stick
    ''' and records the time as syslog.lastbackup, which the maintenance screen shows.
    ''' </summary>
    Private Sub backupmemory()
        If usbroot() = "" Then Exit Sub
        alphain.title = lang.names(689)
        alphain.caption = lang.names(160) & ":"
        alphain.text = Now.ToString("yyMMdd-HHmmss")
        alphain.maxtextlen = 15
        alphain.lcase = True
        alphain.allowcase = False
        alphain.showdialog()
        If alphain.action <> classalphain.alphainaction.enter Then Exit Sub
        If usbdisk.backupmemory(alphain.text) Then
            syslog.lastbackup = Now.ToString("dd/MM/yy HH:mm:ss")
            syslog.save_lastbackup()
            syslog.add(classsyslog.types.config, "Memory backed up to USB. (" & alphain.text & ")")
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(685), lang.keyrefs(16), 2, False, False, False)
        Else
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(686), "", globalicons.stop, False, False, False)
        End If
    End Sub
End Class
