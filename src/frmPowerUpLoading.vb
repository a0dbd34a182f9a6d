' Shows the power-up splash while a background thread loads the instrument's data, then closes
' itself with DialogResult OK. The Load handler picks the logo and starts timerProgress. That
' timer's first tick launches threadTaskLoad. The timer then polls the shared progress field,
' which the thread raises step by step, until it reaches PROGRESS_FINISHED. Holding the logo or
' the hidden service picture during loading makes the thread marshal a startup menu or a
' backup/restore step onto the UI thread with Invoke. setupregistry brings FTP, input, clock,
' network and backlight registry values to fixed settings before power-on is logged.
Imports Microsoft.Win32
Imports System.Threading
Imports System.IO

Public Class frmPowerUpLoading
    ''' <summary>
    ''' Reset and started in the Load handler.
    ''' </summary>
    Dim swstarted As New System.Diagnostics.Stopwatch
    Dim appinfo As String = ""

    ''' <summary>
    ''' Load stage shared between threads: the loader thread writes it and both timers read it on
    ''' the UI thread. 0 means not started, 1 means the thread has been launched, values up to 10
    ''' follow the load steps, and PROGRESS_FINISHED ends the form.
    ''' </summary>
    Dim progress As Integer = 0
    Const PROGRESS_FINISHED As Integer = 11
    Dim logodown As Boolean = False
    ''' <summary>
    ''' 0 means idle and 1 means the hidden service picture is held. The loader thread sets it to 2
    ''' once it has made its check, so a later MouseDown, which only acts on 0, cannot raise a
    ''' request.
    ''' </summary>
    Dim backuprestordown As Byte = 0
    Dim bmcustom As Bitmap
    ''' <summary>
    ''' True only when the custom logo file exists and its width and height both match the built-in
    ''' logo. Otherwise the built-in image is shown.
    ''' </summary>
    Dim custombitmap As Boolean

    Private Sub timerSpinner_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerSpinner.Tick
        Static i As Integer
        'New Pic
        bsprogressbarLoading.value = CSng((progress / 10) * 100)
        Dim g As Graphics = CreateGraphics()
        ' The spinner resource is a strip of 16-pixel frames. Frame i is cut from x = i*16, so i=3
        ' takes x=48, and it is painted at (56,147) on the form.
        g.DrawImage(My.Resources.bm_smallspinnerblack, New Rectangle(56, 147, 16, 16), New Rectangle(i * 16, 0, 16, 16), GraphicsUnit.Pixel)
        g.Dispose()
        i += 1
        ' Cycles through frames 0 to 7, so the strip must hold at least 8 frames.
        If i > 7 Then i = 0
    End Sub

    Private Sub frmPowerUpLoading_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Cursor.Hide()
        ' Splitting the assembly full name on commas gives the assembly name in s(0) and its
        ' Version part in s(1). The culture and key token parts are dropped.
        Dim s() As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.FullName.ToString.Split(","c)
        appinfo = "Application=" & s(0) & ", " & s(1)
        labSoftwareData.Text = appinfo
        labSoftwareData.Font = ftmenuvalue
        labStatus.Font = ftmenubutton
        labCopyright.Font = ftmenuvalue
        Me.custombitmap = False
        If IO.File.Exists("\SDMemory\ADP600\Pictures\poweruplogo.png") Then
            Me.bmcustom = New Bitmap("\SDMemory\ADP600\Pictures\poweruplogo.png")
            If Me.bmcustom.Width = My.Resources.bm_poweruplogo.Width And Me.bmcustom.Height = My.Resources.bm_poweruplogo.Height Then
                Me.custombitmap = True
            End If
        End If
        If Me.custombitmap Then
            PictureBox1.Image = Me.bmcustom
        Else
            PictureBox1.Image = My.Resources.bm_poweruplogo
        End If
        swstarted.Reset()
        swstarted.Start()
        ' Paints the first spinner frame and progress value at once instead of waiting for the
        ' first spinner tick.
        timerSpinner_Tick(sender, e)
        timerProgress.Enabled = True
    End Sub

    Private Sub timerProgress_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerProgress.Tick
        ' The timer is disabled while the tick runs and only re-enabled by the branches that must
        ' keep polling. In the finished branch it therefore stays off.
        timerProgress.Enabled = False
        Select Case progress
            Case 0
                progress = 1
                ' Runs only on the first tick, because progress is set to 1 first, so the loader
                ' thread is started once.
                startLoad()
                timerProgress.Enabled = True
            Case PROGRESS_FINISHED
                ' The TCP server starts only after config has been loaded by the thread, and only
                ' when network comms are configured and Ethernet is connected.
                If config.service.networkcomms <> 0 AndAlso EthernetConnected() Then
                    TCPServerStart()
                End If
                timerSpinner.Enabled = False
                ' Setting DialogResult closes this form when it was shown modally.
                DialogResult = Windows.Forms.DialogResult.OK
            Case Else
                timerProgress.Enabled = True
        End Select
    End Sub

    Private Sub startLoad()
        Dim tasksub As New Thread(AddressOf threadTaskLoad)
        ' A background thread will not keep the process alive if the application exits during
        ' loading.
        tasksub.IsBackground = True
        tasksub.Start()
    End Sub

    Private Sub threadTaskLoad()
        ' Presses on the hidden service picture made during this pause are seen by the
        ' backuprestordown check below.
        Thread.Sleep(1000)
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        progress = 2
        ' Invoke runs the backup/restore step on the UI thread and blocks this thread until it
        ' returns. The request only counts if the picture is still held here, because MouseUp
        ' resets the flag to 0.
        If backuprestordown = 1 Then Invoke(New MethodInvoker(AddressOf backuprestoresettings))
        backuprestordown = 2
        instrument.load(classMaintenance.INSTRUMENTFILE, False)
        maintenance.load(0, False)
        maintenance.serviceinspection.load_recommendedfrequency()
        syslog.load_lastbackup()
        instrument.cfrenabled = 1

        galravel.load()
        progress = 3

        newcalib.load()
        galravel.filters.load()
        linearisation.load()
        progress = 4

        methods.loadfromdatabase()
        progress = 5

        scales.loadfromdatabase()
        progress = 6

        tcs.loadfromdatabase()
        progress = 7

        config.loadfromdatabase()
        progress = 9

        'DO Prior to user database to load default user permissoins at start 
        users.loadfromdatabase()
        progress = 10

        methods.initselectedmethod()
        setupzerospanmethods()

        ' Runs after users are loaded, since setupregistry reads a member's pin when it has to
        ' reset the FTP user.
        setupregistry()

        syslog.add(classsyslog.types.compl, "Instrument powered ON.")

        ' The logo must still be held at the end of loading. The menu then runs on the UI thread
        ' while progress stays at 10, and the form only finishes after the menu returns.
        If logodown Then
            Invoke(New MethodInvoker(AddressOf startupmenu))
        End If
        ' Set last, so the progress timer only closes the form after every load step and any
        ' invoked menu have completed.
        progress = PROGRESS_FINISHED
    End Sub

    Private Sub setupregistry()
        Dim keyValue As String
        Dim registryactivesyncchanged As Boolean = False

        Dim registryKey1 As RegistryKey

        '### FTP Server ####: HKEY_LOCAL_MACHINE>Comm>FTPD
        registryKey1 = Registry.LocalMachine.OpenSubKey("Comm\FTPD", True)
        ' Values are compared as strings. A DWord 1 converts to "1", and a missing value reads as
        ' "", which never matches, so it is written.
        keyValue = CType(registryKey1.GetValue("UseAuthentication", ""), String)
        If Not keyValue = "1" Then
            registryKey1.SetValue("UseAuthentication", 1, RegistryValueKind.DWord)
            registryactivesyncchanged = True
        End If
        keyValue = CType(registryKey1.GetValue("AllowAnonymous", ""), String)
        If Not keyValue = "0" Then
            registryKey1.SetValue("AllowAnonymous", 0, RegistryValueKind.DWord)
            registryactivesyncchanged = True
        End If
        keyValue = CType(registryKey1.GetValue("AllowAnonymousUpload", ""), String)
        If Not keyValue = "0" Then
            ' Unlike its neighbours, this value is written as a string "0".
            registryKey1.SetValue("AllowAnonymousUpload", "0")
            registryactivesyncchanged = True
        End If
        keyValue = CType(registryKey1.GetValue("BaseDir", ""), String)
        ' Adding a backslash lets a stored value without a trailing backslash match. For example,
        ' "\SDMemory\ADP600" becomes "\SDMemory\ADP600\" and equals the target. A stored
        ' "\SDMemory\ADP600\" becomes "\\" at the end and is rewritten.
        If keyValue & "\" <> "\SDMemory\ADP600\" Then
            ' Writes the target path with its last character, the trailing backslash, removed.
            registryKey1.SetValue("BaseDir", "\SDMemory\ADP600\".Substring(0, "\SDMemory\ADP600\".Length - 1))
            registryactivesyncchanged = True
        End If
        keyValue = CType(registryKey1.GetValue("DefaultDir", ""), String)
        If keyValue & "\" <> "\SDMemory\ADP600\User\" Then
            registryKey1.SetValue("DefaultDir", "\SDMemory\ADP600\User\".Substring(0, "\SDMemory\ADP600\User\".Length - 1))
            registryactivesyncchanged = True
        End If
        registryKey1.Close()

        '#### SIP ####: HKEY_CURRENT_USER/ControlPanel/SIP
        registryKey1 = Registry.CurrentUser.OpenSubKey("ControlPanel\SIP", True)
        keyValue = CType(registryKey1.GetValue("TurnOffAutoDeploy", ""), String)
        If Not keyValue = "1" Then
            registryKey1.SetValue("TurnOffAutoDeploy", 1, RegistryValueKind.DWord)
        End If
        keyValue = CType(registryKey1.GetValue("Disabled", ""), String)
        If Not keyValue = "0" Then
            registryKey1.SetValue("Disabled", 0, RegistryValueKind.DWord)
        End If
        registryKey1.Close()

        '#### Keybd ####: HKEY_CURRENT_USER/ControlPanel/Keybd
        registryKey1 = Registry.CurrentUser.OpenSubKey("ControlPanel\Keybd", True)
        keyValue = CType(registryKey1.GetValue("RepeatRate", ""), String)
        If Not keyValue = "0" Then
            registryKey1.SetValue("RepeatRate", 0, RegistryValueKind.DWord)
        End If
        registryKey1.Close()

        '#### AutoDST ####:
        registryKey1 = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Clock", True)
        keyValue = CType(registryKey1.GetValue("AutoDST", ""), String)
        If Not keyValue = "0" Then
            registryKey1.SetValue("AutoDST", 0, RegistryValueKind.DWord)
        End If
        registryKey1.Close()

        '#### Use IP: HKEY_LOCAL_MACHINE>Comm>FEC1>Parms>TcpIp>UseBootIpConfig 0=DHCP, 1=static
        registryKey1 = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp", True)
        keyValue = CType(registryKey1.GetValue("UseBootIpConfig", ""), String)
        If Not keyValue = "0" Then
            registryKey1.SetValue("UseBootIpConfig", 0, RegistryValueKind.DWord)
        End If

        ' Only changes to the FTP values raise the flag. When they do, the administrator account
        ' gets the pin of users.member(2), the FTP service is refreshed and awaited, and
        ' activesync is enabled. This block runs while the TcpIp key is still open, which is
        ' closed just after.
        If registryactivesyncchanged Then 'actively set FTP user
            Dim network_username As String = "administrator"
            NTLMSetUserInfo(network_username, users.member(2).pin)
            Dim workingprocess1 As Process = Process.Start("SERVICES", "REFRESH FTP0:")
            workingprocess1.WaitForExit()
            workingprocess1.Close()

            config.service.activesyncenabled = 1
            config.service.activesyncenableupdateregistry()
        End If

        registryKey1.Close()

        '#### Backlight ####: HKEY_CURRENT_USER/ControlPanel/Backlight
        registryKey1 = Registry.CurrentUser.OpenSubKey("ControlPanel\Backlight", True)
        keyValue = CType(registryKey1.GetValue("BacklightPwmMinValue", ""), String)
        If Not keyValue = "10" Then
            registryKey1.SetValue("BacklightPwmMinValue", 10, RegistryValueKind.DWord)
        End If
        keyValue = CType(registryKey1.GetValue("BacklightPwmMaxValue", ""), String)
        If Not keyValue = "255" Then
            registryKey1.SetValue("BacklightPwmMaxValue", 255, RegistryValueKind.DWord)
        End If
        registryKey1.Close()
    End Sub

    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        logodown = True
        ' The label tells the user the startup menu has been requested while the logo is held.
        ' MouseUp cancels the request.
        labSoftwareData.Text = "Default Request - " & appinfo
    End Sub
    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        logodown = False
        labSoftwareData.Text = appinfo
    End Sub

    ''' <summary>
    ''' Lets the user pick a USB instrument folder and then one of its backups, check that it is
    ''' compatible, and copy it back. On failure the user is asked whether to retry, and a Yes
    ''' repeats the whole selection.
    ''' </summary>
    Private Sub restorememoryfromusb()
        Dim cancelmain As Boolean = False
        Dim notcompatiblefolder As Boolean = False
        Dim mostrecentchoice As Integer
        Dim bckfolder() As String
        Dim retry As Boolean = False
        Dim backupchosen As Boolean = False
        Dim write_ok As Boolean = True
        Dim dirconfig() As String
        Dim folderindex As Integer
        ' Starts with one empty entry, so the log lines below can read bckfolder(mostrecentchoice)
        ' at index 0 even when no folder was offered.
        bckfolder = New String() {""}

        Do
            notcompatiblefolder = False
            dirconfig = usbdisk.restoreoptionsinstr() 'get folder names
            If dirconfig.Length > 0 Then
                folderindex = 0
                Do
                    mostrecentchoice = 0
                    alist.autolistfromarray(folderindex, lang.dialogs(491), dirconfig, False, True) 'select folder for sub screen
                    If alist.action = classalist.actionresult.selected Then
                        If usbdisk.restoreoptionsbackup(dirconfig(folderindex), bckfolder) Then 'get backup names for selected folder or clone if no backups, add cancel
                            ' Grows the backup list by one and puts the localized cancel text in
                            ' the new last slot.
                            ReDim Preserve bckfolder(bckfolder.Length)
                            bckfolder(bckfolder.Length - 1) = lang.keyrefs(26) 'cancel
                            alist.autolistfromarray(mostrecentchoice, dirconfig(folderindex), bckfolder, False, True) 'select folder for sub screen
                            If alist.action = classalist.actionresult.selected Then
                                If alist.items(mostrecentchoice).ToString = lang.keyrefs(26) Then 'cancel
                                    backupchosen = False
                                Else
                                    backupchosen = True
                                End If
                            End If
                        End If
                    End If
                Loop Until backupchosen Or alist.action = classalist.actionresult.quit
                If alist.action = classalist.actionresult.selected And Not alist.items(mostrecentchoice).ToString = lang.keyrefs(26) Then
                    Dim disklabel As String = ""
                    usbdisk.singleusbdiskname(disklabel)
                    ' The backup path is disk label, folder, Backups and backup name. It is only
                    ' restored when clonefoldercompatible accepts it.
                    If usbdisk.clonefoldercompatible(disklabel & "\" & dirconfig(folderindex) & "\Backups\" & bckfolder(mostrecentchoice) & "\", True) Then
                        write_ok = usbdisk.restorefromfolder(disklabel & "\" & dirconfig(folderindex) & "\Backups\" & bckfolder(mostrecentchoice)) 'copy folder
                    Else
                        write_ok = False
                        notcompatiblefolder = True
                    End If
                Else
                    cancelmain = True
                End If
            Else
                ' No folders on the disk is reported as a restore failure, with the retry prompt.
                write_ok = False
            End If
            retry = False
            ' A quit from the folder list ends without any message or log.
            If Not cancelmain Then
                If write_ok Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(523), "", 2, False, False, False) 'success
                    syslog.add(classsyslog.types.config, "Memory restored from backup. (" & bckfolder(mostrecentchoice) & ")")
                ElseIf notcompatiblefolder Then
                    If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(524, 1), lang.keyrefs(24), globalicons.warning, False, False, False) = 1 Then 'NO=4 YES=1 'yes 
                        syslog.add(classsyslog.types.config, "Memory restored failed. (not compatible, " & bckfolder(mostrecentchoice) & ")")
                        retry = True
                    End If
                Else
                    If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(526), lang.keyrefs(24), globalicons.warning, False, False, False) = 1 Then 'NO=4 YES=1 'yes 
                        syslog.add(classsyslog.types.config, "Memory restored failed. (" & bckfolder(mostrecentchoice) & ")")
                        retry = True
                    End If
                End If
            End If
        Loop While retry
    End Sub

    Private Sub startupmenu()
        headerinfographic.Clear(Color.Black) 'clear info
        headerinfographic.FillRectangle(New SolidBrush(COLOUR_HEADER_SUCCESS), 0, 0, headerinfobitmap.Width, 74)
        drawHeaderTime(headerinfographic, COLOUR_HEADER_SUCCESS, True)

        ' Choice 1 leads to a memory restore from USB, choice 2 opens the default service tools,
        ' and any other choice does nothing.
        Dim choice As Integer = msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(481, 5), lang.keyrefsmuli(New Integer() {42, 43}), globalicons.stop, True, False, False)
        If choice = 1 Then
            Dim cancelled As Boolean
            cancelled = False
            Do
                If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(487, 3), lang.keyrefs(16), globalicons.stop, True, False, False) <> 1 Then 'other dialog
                    cancelled = True
                End If
            Loop Until usbdisk.noofusbdisks(True) = 1 Or cancelled
            If Not cancelled Then
                restorememoryfromusb()
            End If
        ElseIf choice = 2 Then
            headergraphic.Clear(Color.Black)
            frmMenuServiceToolsDefault.ShowDialog()
        End If
    End Sub

    Private Sub picHiddenService_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHiddenService.MouseDown
        If backuprestordown = 0 Then
            ' The label changes only on the first press, while the flag is 0.
            backuprestordown = 1 'down (long press)
            labSoftwareData.Text = "Backup/Restore Request - " & appinfo
        End If
    End Sub

    Private Sub picHiddenService_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHiddenService.MouseUp
        ' Releasing always clears the request, including the value 2 set by the loader thread.
        backuprestordown = 0
        labSoftwareData.Text = appinfo
    End Sub
End Class
