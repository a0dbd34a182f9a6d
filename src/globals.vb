' Holds the program-wide state of the instrument's touch-screen application, together with the
' shared helpers that draw, print and serve a network client from that state. main first builds
' fonts, button faces, menu icons, seven-segment glyphs, spinner frames and header icons into this
' module's arrays. It then cycles forever through loader, power-on, measurement display and
' standby. The drawing helpers read those cached bitmaps, fonts and colours directly, so main's
' set-up calls must have run before any form paints. Printer text is built with literal
' backslash-r and backslash-n escapes, which sendstringtoprinter turns into real line ends before
' sending to a USB, serial or network printer. One TCP client at a time is accepted by a polling
' timer and dropped by a second timer once reads and writes stop for ten seconds.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports System.Text
Imports System.Net
Imports System.Diagnostics
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Data.SqlServerCe
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Imports System.Security.Cryptography

Partial Module globals

    ' ---- STRING VALUES ----------------------------------------------------------------------------------------------------------------------------
    ' -- APPLICATION -----------------------------------------------------------------------------------------------------------------------------
    Public Const appPath As String = "\SDMemory\ADP600\"
    ''' <summary>
    ''' Folder holding the settings databases. backupsettings copies only its top-level files, and
    ''' each backup it makes is a subfolder here, which backuprestoresettings lists by name.
    ''' </summary>
    Public Const dbPath As String = "\SDMemory\ADP600\Databases\"
    Public Const userPath As String = "\SDMemory\ADP600\User\"
    ' ADP Serial No Prefix
    Public Const instrSerNoPrefix As String = "PY"
    Public Const instrSerNoPrefixOld As String = "PX"
    Public selectedlanguageinlocal As String = "english"

    ' ---------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- BOOLEAN VARIABLES ------------------------------------------------------------------------------------------------------------------------
    Public Const USERFID As Boolean = True
    Public autopoweron As Boolean = False
    Public startupdate As Boolean = False

    ' ---------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- COLOUR VALUES ----------------------------------------------------------------------------------------------------------------------------
    ' -- GENERAL -----------------------------------------------------------------------------------------------------------------------------------
    Public sbenabledtext As New SolidBrush(Color.White)
    Public sbdisabledtext As New SolidBrush(Color.DarkGray)
    Public sbtextonform As New SolidBrush(Color.Black)
    Public COLOUR_FLINTGREY As Color = Color.FromArgb(131, 131, 133)
    Public COLOUR_GOOSEGREY As Color = Color.FromArgb(176, 176, 174)
    Public COLOUR_FLINTGREY_DOWN As Color = Color.FromArgb(88, 88, 90)
    Public COLOUR_BLUEBUTTON As Color = Color.FromArgb(77, 69, 136)
    Public COLOUR_GREENBUTTON As Color = Color.FromArgb(63, 191, 59)
    Public COLOUR_YELLOWBUTTON As Color = Color.FromArgb(191, 171, 79)
    Public COLOUR_REDBUTTON As Color = Color.FromArgb(191, 63, 63)
    Public headerbackcolour As Color = Color.Black
    ''' <summary>
    ''' Background shared by popups, progress boxes and cleared picture boxes, so a theme change
    ''' here reaches all of them.
    ''' </summary>
    Public mainbackcolour As Color = COLOUR_GOOSEGREY
    Public separatorcolor As Color = Color.Black
    Public brushwhite As New SolidBrush(Color.White)
    ''' <summary>
    ''' Index into the BUTTONCOLOUR_ values. It is the colour given to the list items built by
    ''' selectscale and selecttc.
    ''' </summary>
    Public buttoncolouropt As Integer = BUTTONCOLOUR_GREY


    ' -- HEADER INFORMATION ----------------------------------------------------------------------------------------------------------------------
    Public screenwidth As Integer = 480
    Public screenheight As Integer = 800
    Public Const headerheight As Integer = 78
    ''' <summary>
    ''' Shared header drawing surface. Its size is fixed when the module starts, so changing
    ''' screenwidth later does not resize it. headergraphic draws into this same bitmap.
    ''' </summary>
    Public headerbitmap As New Bitmap(screenwidth, headerheight)
    Public headergraphic As Graphics = Graphics.FromImage(headerbitmap)
    Public headerinfowidth As Integer
    ''' <summary>
    ''' The 130-pixel width matches the header panels filled by drawHeaderPeltierData and
    ''' drawHeaderTime, which draw at most 130 pixels across.
    ''' </summary>
    Public headerinfobitmap As New Bitmap(130, headerheight)
    Public headerinfographic As Graphics = Graphics.FromImage(headerinfobitmap)
    Public globalheadercolour As Color = COLOUR_HEADER_DANGER
    Public globalheadericon As Integer = 0

    ' -- MENU BITMAPS ----------------------------------------------------------------------------------------------------------------------------
    Public bmmenuicons(36, 10) As Bitmap
    ''' <summary>
    ''' Written into the cache's version file as "MenuIcons " followed by this text. Changing it
    ''' makes setupmenuicons treat the cache as stale and rebuild every PNG from the resource sheet
    ''' on the next start.
    ''' </summary>
    Public Const MENUICONS_VERSION As String = "1.0.28"
    Public Const MENUICONS_NONE As Integer = 0
    Public Const MENUICONS_MAIN As Integer = 1
    Public Const MENUICONS_QUIT As Integer = 2
    Public Const MENUICONS_UP As Integer = 3
    Public Const MENUICONS_DOWN As Integer = 4
    Public Const MENUICONS_CALIB As Integer = 5
    Public Const MENUICONS_TOOLS As Integer = 6
    Public Const MENUICONS_SETUP As Integer = 7
    Public Const MENUICONS_INFO As Integer = 8
    Public Const MENUICONS_HELP As Integer = 9
    Public Const MENUICONS_PRINT As Integer = 10
    Public Const MENUICONS_CALIBGREY As Integer = 11
    Public Const MENUICONS_PADLOCK As Integer = 12
    Public Const MENUICONS_POWER As Integer = 13
    Public Const MENUICONS_HOME As Integer = 14
    Public Const MENUICONS_GREENREAD As Integer = 15
    Public Const MENUICONS_QUITREDBACK As Integer = 16
    Public Const MENUICONS_OPTOFF As Integer = 17
    Public Const MENUICONS_OPTON As Integer = 18
    Public Const MENUICONS_LEFT As Integer = 19
    Public Const MENUICONS_RIGHT As Integer = 20
    Public Const MENUICONS_PLUS As Integer = 21
    Public Const MENUICONS_MINUS As Integer = 22
    Public Const MENUICONS_REDQUIT As Integer = 23
    Public Const MENUICONS_BACKSPACE As Integer = 24
    Public Const MENUICONS_GREENTICK As Integer = 25
    Public Const MENUICONS_REDCROSS As Integer = 26
    Public Const MENUICONS_RETRY As Integer = 27
    Public Const MENUICONS_RECORDENABLED As Integer = 28
    Public Const MENUICONS_RECORDDISABLED As Integer = 29
    Public Const MENUICONS_HOMEONGREEN As Integer = 30
    Public Const MENUICONS_OPTIONONORANGE As Integer = 31
    Public Const MENUICONS_TOOLONORANGE As Integer = 32
    Public Const MENUICONS_WARNINGTRIANGLE As Integer = 33
    Public Const MENUICONS_DATA As Integer = 34
    Public Const MENUICONS_DATAGREY As Integer = 35


    ' -- BUTTON GRAPHICS -----------------------------------------------------------------------------------------------------------------------------------
    Public bmbuttonsblank(8, 3) As Bitmap
    Public Const MENUICONS_BACK_DISABLED As Integer = 0
    Public Const MENUICONS_BACK_UP As Integer = 1
    Public Const MENUICONS_BACK_DOWN As Integer = 2
    Public Const MENUICONS_BACK_BACK As Integer = 3
    Public Const MENUICONS_BACK_RED As Integer = 4
    Public Const MENUICONS_BACK_ORANGE As Integer = 5
    Public Const MENUICONS_BACK_GREEN As Integer = 6
    Public Const MENUICONS_BACK_BLUE As Integer = 7
    Public Const MENUICONS_BACK_PURPLE As Integer = 8
    Public Const MENUICONS_BACK_BROWN As Integer = 9
    ''' <summary>
    ''' BUTTONCOLOUR_ values are row numbers in the blank-button resource sheet, and BUTTON_ values
    ''' are its column numbers, each row and column 27 pixels apart.
    ''' </summary>
    Public Const BUTTONCOLOUR_GREY As Integer = 0
    Public Const BUTTONCOLOUR_BLUE As Integer = 1
    Public Const BUTTONCOLOUR_GREEN As Integer = 2
    Public Const BUTTONCOLOUR_ORANGE As Integer = 3
    Public Const BUTTONCOLOUR_RED As Integer = 4
    Public Const BUTTONCOLOUR_WHITE As Integer = 5
    Public Const BUTTONCOLOUR_PURPLE As Integer = 6
    Public Const BUTTONCOLOUR_BROWN As Integer = 7
    Public Const BUTTON_DISABLED As Integer = 0
    Public Const BUTTON_UP As Integer = 1
    Public Const BUTTON_DOWN As Integer = 2

    ' -- TOUCH INPUT PARAMETERS ----------------------------------------------------------------------------------------------------------------------
    Public showcursor As Boolean = False

    ' -- PRINTER SETTINGS ----------------------------------------------------------------------------------------------------------------------------
    Public printheader As Byte = 0

    ' -- LAST BATCH NO -------------------------------------------------------------------------------------------------------------------------------
    Public lastbatch As Integer

    ' Global standard fonts

    Public stdwestfontface As String = "Tahoma"
    Public stdwestnarrowfontface As String = "Arial Narrow"
    Public stdchinfontface As String = "MS Hei"
    Public stdchinnarrowfontface As String = "MS Hei"
    Public stdfontface As String = stdwestfontface
    Public stdnarrowfontface As String = stdwestnarrowfontface
    Public stdfontsize As Integer = 16
    Public ftmenubutton As Font
    Public ftmenuvalue As Font
    Public ftsmallnarrowfont As Font
    Public ftsmallfontnotbold As Font
    Public ftboldarial As Font
    Public ftregulararial As Font


    Public ftmenuwesternbutton As Font
    Public ftmenuwesternvalue As Font

    ' ---------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- BITMAP GRAPHICS --------------------------------------------------------------------------------------------------------------------------
    ' -- 7 SEGMENT DISPLAY ---------------------------------------------------------------------------------------------------------------------------
    Public bm7seglarge(13, 4) As Bitmap
    Public Const BM7SEGLARGE_BLACKONWHITE As Integer = 0
    Public Const BM7SEGLARGE_WHITEONGREEN As Integer = 1
    Public Const BM7SEGLARGE_WHITEONORANGE As Integer = 2
    Public Const BM7SEGLARGE_WHITEONRED As Integer = 3
    ''' <summary>
    ''' The small glyph set has eight colour variants, named by the BM7SEGSMALL_ constants, and
    ''' init7segbitmaps fills every one of them.
    ''' </summary>
    Public bm7segsmall(13, 8) As Bitmap
    Public Const BM7SEGSMALL_BLACKONWHITE As Integer = 0
    Public Const BM7SEGSMALL_WHITEONGREEN As Integer = 1
    Public Const BM7SEGSMALL_WHITEONORANGE As Integer = 2
    Public Const BM7SEGSMALL_WHITEONREF As Integer = 3
    Public Const BM7SEGSMALL_WHITEONBLACK As Integer = 4
    Public Const BM7SEGSMALL_GREENONWHITE As Integer = 5
    Public Const BM7SEGSMALL_ORANGEONWHITE As Integer = 6
    Public Const BM7SEGSMALL_REDONWHITE As Integer = 7


    ' -- LOADING SPINNER -----------------------------------------------------------------------------------------------------------------------------
    Public bmspinnerblank(18) As Bitmap
    Public bmspinnersearching(18) As Bitmap
    Public bmspinnerhourglass(18) As Bitmap
    Public bmspinnerprogress(20) As Bitmap

    ' -- VIRTUAL KEYBOARD ----------------------------------------------------------------------------------------------------------------------------
    Public bmcomqwertyup(18, 2) As Bitmap
    Public bmcomqwertydown(18, 2) As Bitmap
    Public bmsoftkeysup(4) As Bitmap
    Public bmsoftkeysdown(4) As Bitmap

    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- CLASS INSTANCES --------------------------------------------------------------------------------------------------------------------------
    '
    ' -- INTERFACE CLASSES ---------------------------------------------------------------------------------------------------------------------------
    Public menus As New classmenu
    Public Const MENUSETUP_TITLES As Byte = 0
    Public Const MENUSETUP_NOOFITEMS As Byte = 1
    Public Const MENUSETUP_ITEMS As Byte = 2
    Public Const MENUSETUP_FLAGS As Byte = 12
    ''' <summary>
    ''' The flags are powers of two, so several can be combined with Or and tested with And.
    ''' </summary>
    Public Const MENU_FLAGS_NONE As Integer = 0
    Public Const MENU_FLAGS_VALUE As Integer = 1
    Public Const MENU_FLAGS_QUICKSEL As Integer = 2
    Public Const MENU_FLAGS_DISABLED As Integer = 4
    ''' <summary>
    ''' Button ids are negative, so they cannot collide with list item indexes, which start at 0. A
    ''' disabled button uses 99 instead.
    ''' </summary>
    Public Const MENU_BUTTONID_QUIT As Integer = -1
    Public Const MENU_BUTTONID_HOME As Integer = -2
    Public Const MENU_BUTTONID_UP As Integer = -3
    Public Const MENU_BUTTONID_DOWN As Integer = -4
    Public Const MENU_BUTTONID_SCROLL As Integer = -5
    Public Const MENU_BUTTONID_DISABLED As Integer = 99

    Public alist As New classalist
    Public Const LIST_ACTION_NONE As Integer = 0
    Public Const LIST_ACTION_QUIT As Integer = 1
    Public Const LIST_ACTION_SELECTED As Integer = 2
    Public Const LIST_ACTION_HELD As Integer = 3
    Public Const LIST_ACTION_QUITHELD As Integer = 4


    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    ' -- INSTRUMENT INITIALISATION ------------------------------------------------------------------------------------------------------------------------
    Public instrument As New classinstrument
    Public software As New classsoftware
    Public Const MAXSCALES As Integer = 100
    Public Const MAXTCS As Integer = 100
    Public Const MAXLIMITS As Integer = 2
    Public Const MAXUSERS As Integer = 50
    ''' <summary>
    ''' The rights are bit values. A user's rights field can hold several at once, and login tests
    ''' it with And against the single right it needs.
    ''' </summary>
    Public Const RIGHTCHANGEPROD As Integer = 1
    Public Const RIGHTZERO As Integer = 2
    Public Const RIGHTSPAN As Integer = 4
    Public Const RIGHTTOOLS As Integer = 8
    Public Const RIGHTSETUP As Integer = 16
    Public Const PASSWORDENTRY_QUIT As Byte = 0
    Public Const PASSWORDENTRY_ENTER As Byte = 1
    Public Const PASSWORDENTRY_CHANGE As Byte = 2

    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- GLOBAL PARAMETERS ------------------------------------------------------------------------------------------------------------------------
    ' -- METHODS & APPLICATION PROGRAMS --------------------------------------------------------------------------------------------------------------
    Public methods As New classmethods
    ''' <summary>
    ''' The method being edited. selectscale, selecttc, selectsettemp, selectfilter and selectscans
    ''' all read and write this object, so a caller points it at the wanted method before calling
    ''' them.
    ''' </summary>
    Public methodtoedit As New classmethods.classmethod
    Public filtertoedit As modpolarimeter.classDigiFilters.classDigiFilter

    Public scales As New classscales
    Public tcs As New classtcs

    Public numin As New classnumin
    Public alphain As New classalphain
    Public msgpopup As New classmsgpopup
    Public config As New classconfig
    Public lang As New structlang

    ' -- SYSTEM --------------------------------------------------------------------------------------------------------------------------------------
    ' Users
    Public users As New classusers
    ' Event log
    Public syslog As New classsyslog
    Public lastloggederror As New classsyslog

    'ADP600 code modifications begin------------------------------------------------------
    ' IP Address Parameters
    Public ipaddressin As New classipaddressin
    'ADP600 code modifications end------------------------------------------------------

    ' -- STATISTICS ----------------------------------------------------------------------------------------------------------------------------------
    Public usagetimers As New stats.classUsageTimers
    Public statsreadings As New stats.classStatsReading
    Public maintenance As New classMaintenance

    ' --------------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- CONSTANT VALUES --------------------------------------------------------------------------------------------------------------------------
    ' -- MISCELLANIOUS -------------------------------------------------------------------------------------------------------------------------------
    Public Const TAB As Integer = 9
    Public Const EOT As Integer = 4
    Public Const OFF As Byte = 0
    ''' <summary>
    ''' Written with a trailing underscore because On is a Visual Basic keyword.
    ''' </summary>
    Public Const ON_ As Byte = 1
    Public Const DBLQUOTE As String = Chr(34)


    ' -- USER ----------------------------------------------------------------------------------------------------------------------------------------
    Public Const USER_NOTLOGGEDIN As Byte = 0
    Public Const USER_ENGINEER As Byte = 1
    Public Const USER_ADMIN As Byte = 2
    Public Const USER_CALIB As Byte = 3
    Public Const USER_OPERATOR As Byte = 4

    ' -- METHODS -------------------------------------------------------------------------------------------------------------------------------------
    Public Const METHOD_NORMAL As Byte = 0
    Public Const METHOD_SPAN As Byte = 1
    Public Const METHOD_USERS As Byte = 2

    ' -- STABILITY ----------------------------------------------------------------------------------------------------------------------------------- 
    Public Const STABNONE As Byte = 0
    Public Const STABDELAY As Byte = 1
    Public Const STABREPEAT As Byte = 2
    Public Const STABSMART As Byte = 3

    ' -- PRINTERS ------------------------------------------------------------------------------------------------------------------------------------
    Public Const PRINTERMODE_NONE As Byte = 0
    Public Const PRINTERMODE_PRINT As Byte = 1
    Public Const PRINTERMODE_SAVE As Byte = 2
    Public Const PRINTERMODE_SAVEPRT As Byte = 3
    Public Const PRINTERMODE_STATS As Byte = 4
    Public Const PRINTERMODE_MULTIPRINT As Byte = 5


    ' -- PRINT PORT ----------------------------------------------------------------------------------------------------------------------------------
    Public Const PRINTSERIAL1NONE As Byte = 0
    Public Const PRINTSERIAL124 As Byte = 1
    Public Const PRINTSERIAL1CSV As Byte = 2


    ' -- PRINT PARALLEL PORT -------------------------------------------------------------------------------------------------------------------------
    Public Const PRINTPARALLELNONE As Byte = 0
    Public Const PRINTPARALLEL24 As Byte = 1

    ''' <summary>
    ''' Listener created by TCPServerStart. mytcpclient and mytcpstream hold the single accepted
    ''' client, and both are Nothing while no client is connected.
    ''' </summary>
    Public tcpserver As TcpListener
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on the Tick handlers below bind to these two
    ''' timers.
    ''' </summary>
    Public WithEvents tcpservertimercheckconnection As New System.Windows.Forms.Timer
    Public mytcpclient As TcpClient
    Public mytcpstream As NetworkStream
    Public WithEvents tcpservertimertimeout As New System.Windows.Forms.Timer
    Public pclseta4 As Byte() = {27, 38, 108, 50, 54, 65}
    ''' <summary>
    ''' Used by sendstringtoprinter for network printers. The connection must already be open before
    ''' printing, because the print code only checks Connected and CanWrite.
    ''' </summary>
    Public NetworkPrintedStream As NetworkStream
    Public NetworkPrinterPort As TcpClient
    Public process_remotedisp As Process

    Public Const PORTCOMMAND_TCP As String = "TCP"

    ' -- PRINT PORT USB-- ----------------------------------------------------------------------------------------------------------------------------
    Public Const PORTCOMMAND_USB As String = "USB"

    Public rfmtcpclient As New TcpClient

    ''' <summary>
    ''' Entry point. The set-up calls run once, then the power cycle loop runs for as long as the
    ''' program runs.
    ''' </summary>
    Public Sub main()

        ' Fonts, button faces, menu icons, seven-segment glyphs, spinners and header icons are
        ' built before any form is shown, because the drawing helpers read these shared arrays
        ' directly.
        createfonts()
        renderbuttons()
        setupmenuicons()
        init7segbitmaps()
        createpeltiericons()
        ' The data folder that the loader's settings backups list, made on the very first start.
        Directory.CreateDirectory(dbPath)
        frmBlankScreen.Show()

        ' This loop has no exit, so main never returns. Each pass is one power-on: the loader, the
        ' instrument switched on, the measurement display until it is switched off, then standby.
        Do
            Dim loader As New frmPowerUpLoading
            loader.ShowDialog()
            poweron()
            ' A new measurement display is created on every power cycle, so each cycle starts from
            ' a freshly built form.
            frmMeasDisp = New frmMeasurementDisplay
            frmMeasDisp.ShowDialog()
            poweroff()
            frmBlankScreen.standby()
        Loop


    End Sub

    ' ---------------------------------------------------------------------------------------------------------------------------------------------
    ' ---- FUNCTIONS --------------------------------------------------------------------------------------------------------------------------------
    ' -- COMMON BACKGROUND GRAPHICS ------------------------------------------------------------------------------------------------------------------

    Public Enum enumtrimside As Integer
        left = 0
        right = 1
    End Enum

    ''' <summary>
    ''' Draws one row of a version list: the caption at x 24 and the code number at x 225. When a
    ''' version is given, it starts 10 pixels after the measured width of the code number, so it
    ''' follows the code whatever the code's length.
    ''' </summary>
    Public Sub drawVersionData(ByVal g As Graphics, ByVal y As Integer, ByVal caption As String, ByVal codeno As String, Optional ByVal version As String = "")

        g.DrawString(caption, ftmenuvalue, stdbrushblack, 24, y)
        g.DrawString(codeno, ftmenubutton, stdbrushblack, 225, y)
        If version <> "" Then
            g.DrawString(version, ftmenuvalue, stdbrushblack, 225 + g.MeasureString(codeno, ftmenubutton).Width + 10, y)
        End If

    End Sub

    ''' <summary>
    ''' Builds a new bitmap the size of picprogress: the icon image offset 4 pixels left, a
    ''' background panel from x 69, a one-pixel border, a fixed title line, and the given text below
    ''' it.
    ''' </summary>
    Public Sub drawprogress(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, ByVal text As String)

        ' The bitmap is handed to the picture box and kept there. Only the Graphics object is
        ' disposed at the end.
        Dim b As New Bitmap(picprogress.Width, picprogress.Height)
        Dim g As Graphics = Graphics.FromImage(b)

        g.DrawImage(picboxIcon.Image, -4, 0)
        g.FillRectangle(New SolidBrush(mainbackcolour), 69, 0, picprogress.Width - 69, picprogress.Height)
        g.DrawRectangle(New Pen(sbtextonform.Color), 0, 0, picprogress.Width - 1, picprogress.Height - 1)
        g.DrawString(lang.names(120), ftmenubutton, New SolidBrush(Color.Black), 70, 10)
        g.DrawString(text, ftmenuvalue, New SolidBrush(Color.Black), 70, 40)
        picprogress.Image = b
        picprogress.Refresh()
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Builds one or more lines for a 24-column printer, with the parameter at column parameterpos
    ''' and the value at column valuepos. Long values are cut after 21 characters.
    ''' </summary>
    Public Function format24coldata(ByVal parameter As String, ByVal value As String, ByVal parameterpos As Integer, ByVal valuepos As Integer) As String

        ' The text is built up in the function's own name, with leading spaces for the parameter
        ' column added first.
        format24coldata = ""
        Dim newline As Boolean = False

        ' Indents the parameter to its start column. For example, parameterpos 2 gives two spaces
        ' before the parameter.
        format24coldata = New String(Chr(32), parameterpos)
        ' A parameter that runs past column 24 is cut there and forces the value onto its own
        ' line.
        If parameter.Length + parameterpos > 24 Then
            parameter = parameter.Substring(0, 24 - parameterpos)
            newline = True
        End If
        ' A parameter that would run into the value's column also forces the value onto a new
        ' line.
        If Not newline Then
            If parameterpos + parameter.Length > valuepos Then
                newline = True
            End If
        End If
        ' So does a value that would run past column 24 when placed at valuepos.
        If Not newline Then
            If valuepos + value.Length > 24 Then
                newline = True
            End If
        End If
        format24coldata += parameter
        If newline Then
            ' This is a literal backslash-r backslash-n, not a real line break.
            ' sendstringtoprinter turns each pair into CR and LF when the text is printed.
            format24coldata += "\r\n"
            ' A value longer than a full line is split: its first 21 characters plus "..." fill
            ' one line, and the rest goes on the next line. For example, a 30-character value
            ' gives 21 characters and "..." followed by the last 9. value is then cleared so it is
            ' not appended a second time.
            If value.Length > 24 Then
                format24coldata += value.Substring(0, 21) + "...\r\n"
                format24coldata += value.Substring(21)
                value = ""
            Else
                ' On its own line, a short value keeps its usual column. Otherwise it is
                ' right-aligned to column 24; for example, a 10-character value with valuepos 20
                ' gets 24 - 10 = 14 leading spaces.
                If value.Length <= 24 - valuepos Then
                    format24coldata += New String(Chr(32), valuepos)
                Else
                    format24coldata += New String(Chr(32), 24 - value.Length)
                End If
            End If
        Else
            ' Same-line case: pads from the end of the parameter up to valuepos. For example,
            ' "Temp", "25.0", 0 and 10 give "Temp" plus six spaces, then "25.0" and the line end.
            format24coldata += New String(Chr(32), valuepos - format24coldata.Length)
        End If
        format24coldata += value
        format24coldata += "\r\n"

    End Function

    ''' <summary>
    ''' Loops on a list of backups until the user quits. Choosing the last entry creates a new
    ''' backup; choosing any other entry offers to restore from it or delete it. A completed restore
    ''' also ends the loop.
    ''' </summary>
    Public Sub backuprestoresettings()

        Dim dirInfo As New DirectoryInfo(dbPath)
        Dim restoreinstrument As Boolean = False

        ' The folder list is rebuilt on each pass, so a backup that was just created or deleted
        ' shows up straight away.
        Do

            Dim subdirs() As DirectoryInfo = dirInfo.GetDirectories()
            Dim backupitems() As String
            Dim dirlisting As String = ""
            ' Subfolder names are joined with tabs, and "Create new..." is always appended last.
            ' That is why the index test below treats the final item as the create action.
            For Each onedirectory As DirectoryInfo In subdirs
                dirlisting += onedirectory.Name + vbTab
            Next
            dirlisting += "Create new..."
            backupitems = dirlisting.Split(vbTab)
            Dim backupselected As Integer = 0
            alist.autolistfromarray(backupselected, "Backup / Restore Settings", backupitems, False, False)
            If alist.action = classalist.actionresult.selected Then

                ' The last index is the "Create new..." entry.
                If backupselected = backupitems.Count - 1 Then

                    ' -------------------------------------------------------------------------------------------------------------------------
                    ' Select Backup name and create subfolder with database in
                    '
                    Dim files() As FileInfo = dirInfo.GetFiles("*.*")

                    ' Create Subfolder
                    dirlisting = ""
                    alphain.title = "Backup Name"
                    alphain.caption = "Name:"
                    ' The suggested name is a timestamp of year, month, day, hour, minute and
                    ' second. With the 15-character limit it fits exactly, since "yyMMdd-HHmmss"
                    ' is 13 characters.
                    alphain.text = Now.ToString("yyMMdd-HHmmss")
                    alphain.maxtextlen = 15
                    alphain.lcase = True
                    alphain.allowcase = False
                    alphain.showdialog()
                    If alphain.action = classalphain.alphainaction.enter Then
                        ' A name that already exists as a folder is refused with a warning, so
                        ' backupsettings never copies into an existing backup.
                        Dim newfolder As New DirectoryInfo(dirInfo.FullName + alphain.text)
                        If Not newfolder.Exists Then
                            backupsettings(alphain.text)
                        Else
                            ' Folder exists. Show warning.
                            msgpopup.showdialog(lang.dialogs(9), "Backup already exists with this name.", "", globalicons.warning, False, False, False)
                        End If
                    End If
                Else

                    ' -------------------------------------------------------------------------------------------------------------------------
                    ' Restore from backup
                    '
                    Dim restoreselected As Integer = 0
                    Dim curitemstr As String
                    ' The selected folder name is read from the list before the list is reused for
                    ' the restore and delete choices, which overwrites alist's items.
                    curitemstr = alist.items(alist.curpos).value
                    Dim restoreitems() As String = {"Restore from", "Delete backup"}
                    alist.autolistfromarray(restoreselected, curitemstr, restoreitems, False, False)
                    If alist.action = classalist.actionresult.selected Then
                        ' Asks for confirmation with Yes and No buttons, and proceeds only when
                        ' the popup returns 1.
                        If msgpopup.showdialog(lang.dialogs(9), "Are you sure you want to " + _
                                     restoreitems(restoreselected).ToLower + " " + curitemstr + "?", "Yes,No", globalicons.warning, False, False, False) = 1 Then
                            ' Restore
                            If restoreselected = 0 Then

                                ' Remove current files
                                Dim delfiles() As FileInfo = dirInfo.GetFiles("*.*")
                                ' Every current database file is removed except language.sdf, so
                                ' the language data stays as it is across a restore.
                                For Each onefile As FileInfo In delfiles
                                    If Not onefile.Name.ToLower = "language.sdf" Then
                                        onefile.Delete()
                                    End If
                                Next

                                ' Copy files from backup into main folder
                                Dim backupfolder As New DirectoryInfo(dbPath + backupitems(backupselected) + "\")
                                Dim bakfiles() As FileInfo = backupfolder.GetFiles()
                                For Each onefile As FileInfo In bakfiles
                                    If Not onefile.Name.ToLower = "language.sdf" Then
                                        onefile.CopyTo(dirInfo.FullName + "\" + onefile.Name)
                                    End If
                                Next
                                ' Setting quit ends the outer loop after a restore, and
                                ' restoreinstrument brings up the restart message below.
                                alist.action = classalist.actionresult.quit
                                restoreinstrument = True
                            Else

                                ' Delete backup
                                Dim backupfolder As New DirectoryInfo(dbPath + curitemstr)
                                Dim bakfiles() As FileInfo = backupfolder.GetFiles("*.*")
                                For Each onefile As FileInfo In bakfiles
                                    onefile.Delete()
                                Next
                                backupfolder.Delete()
                                syslog.add(SYSLOG_DEBUG, "Memory restoration deleted. (" + curitemstr + ")")

                            End If
                        End If
                    Else
                        ' Cancelling the restore/delete list resets the action so the outer loop
                        ' shows the backup list again instead of quitting.
                        alist.action = classalist.actionresult.none
                    End If

                End If

            End If

        Loop Until alist.action = classalist.actionresult.quit

        ' If an instrument has been restored then ask user to restart
        If restoreinstrument Then
            msgpopup.showdialog(lang.dialogs(9), "Settings restored.  Please restart instrument by unplugging and reconnecting the instrument to the power supply.", "", globalicons.info, False, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Copies every top-level file of the database folder into a new subfolder named backupname.
    ''' Existing subfolders, which are earlier backups, are not copied.
    ''' </summary>
    Public Sub backupsettings(ByVal backupname As String)

        Dim dirInfo As New DirectoryInfo(dbPath)

        ' The file list is taken before the subfolder is created. GetFiles returns only files, so
        ' the new folder is never part of the copy.
        Dim files() As FileInfo = dirInfo.GetFiles("*.*")
        dirInfo.CreateSubdirectory(backupname)

        For Each filename As FileInfo In files
            ' CopyTo without overwrite throws if a file already exists. backuprestoresettings
            ' checks that the folder is new before calling here.
            filename.CopyTo(dirInfo.FullName + backupname + "\" + filename.Name)
        Next

    End Sub

    ''' <summary>
    ''' Replaces every degree sign with "&amp;#xb0;", the XML numeric character reference for the
    ''' same character. The loop splits the string around the first sign on each pass until none
    ''' remain.
    ''' </summary>
    Public Function FormatForXML(ByVal indata As String) As String

        While indata.IndexOf("°") >= 0
            Dim charpos As Integer
            Dim firsthalf As String
            Dim lasthalf As String
            charpos = indata.IndexOf("°")
            firsthalf = indata.Substring(0, charpos)
            lasthalf = indata.Substring(charpos + 1)
            indata = firsthalf + "&#xb0;" + lasthalf
        End While
        FormatForXML = indata

    End Function

    ''' <summary>
    ''' Lets the user pick a printer type. Choosing a network printer also asks for its IP address.
    ''' Cancelling that address entry restores the previous printer and shows the list again.
    ''' </summary>
    Public Sub selectprinter(ByRef printersetting As Byte, ByRef printeripaddress As System.Net.IPAddress, ByVal alisttitle As String)

        Dim prevprinter As Byte = printersetting
        Dim donesel As Boolean
        ' donesel stays True for every outcome except a cancelled address entry, so the loop
        ' repeats only in that case.
        Do
            donesel = True
            alist.autolist(printersetting, alisttitle, 115, 5)
            If alist.action = classalist.actionresult.selected And printersetting = classrecord.printertype.network Then
                ipaddressin.address = printeripaddress
                ipaddressin.title = lang.names(229)
                ipaddressin.caption = lang.names(226) + ":"
                ipaddressin.showdialog()
                If ipaddressin.action = classipaddressin.ipaddressinaction.enter Then
                    printeripaddress = ipaddressin.address
                    donesel = True
                Else
                    ' The printer type goes back to its value on entry, so a network type without
                    ' a confirmed address is never kept.
                    printersetting = prevprinter
                    donesel = False
                End If
            End If
        Loop Until donesel

    End Sub

    ''' <summary>
    ''' Draws a table of individual scans with time, reading and temperature columns. Up to five
    ''' rows go in the left table; when there are six or more scans, a right-hand table at x 244
    ''' takes the rest.
    ''' </summary>
    Public Sub drawsourcedata(ByRef g As Graphics, ByRef resultdata As modpolarimeter.classresult, ByVal ypos As Integer)

        Dim displayreadstr As String = ""
        ' The column heading is lang.names(89) with its last character dropped. The two other
        ' headings are cut to 77 and 50 pixels with "..." so they fit their columns.
        g.DrawString(lang.names(89).Substring(0, lang.names(89).Length - 1), ftmenuvalue, sbtextonform, 16, ypos)
        displayreadstr = lang.names(17)
        trimstring(g, ftmenuvalue, displayreadstr, "...", 77)
        g.DrawString(displayreadstr, ftmenuvalue, sbtextonform, 99, ypos)
        displayreadstr = lang.names(91).Substring(0, lang.names(91).Length - 1)
        trimstring(g, ftmenuvalue, displayreadstr, "...", 50)
        g.DrawString(displayreadstr, ftmenuvalue, sbtextonform, 186, ypos)
        Dim thinline As New Pen(Color.Black)
        g.DrawLine(thinline, 16, ypos + 30, 236, ypos + 30)
        Dim sourcedisplaymax1 As Integer
        Dim sourcedisplaymax2 As Integer
        ' Number of rows in each table. For example, 8 scans give 5 rows on the left and 3 on the
        ' right.
        If resultdata.method.scans < 6 Then
            sourcedisplaymax1 = resultdata.method.scans
            sourcedisplaymax2 = 0
        Else
            sourcedisplaymax1 = 5
            sourcedisplaymax2 = resultdata.method.scans - 5
            g.DrawString(lang.names(89).Substring(0, lang.names(89).Length - 1), ftmenuvalue, sbtextonform, 244, ypos)
            displayreadstr = lang.names(17)
            trimstring(g, ftmenuvalue, displayreadstr, "...", 77)
            g.DrawString(displayreadstr, ftmenuvalue, sbtextonform, 327, ypos)
            displayreadstr = lang.names(91).Substring(0, lang.names(91).Length - 1)
            trimstring(g, ftmenuvalue, displayreadstr, "...", 50)
            g.DrawString(displayreadstr, ftmenuvalue, sbtextonform, 414, ypos)
            g.DrawLine(thinline, 244, ypos + 30, 464, ypos + 30)
            ' Vertical separators run 32 pixels of heading plus 28 pixels per row.
            g.DrawLine(thinline, 319, ypos, 319, ypos + 32 + 28 * sourcedisplaymax2)
            g.DrawLine(thinline, 406, ypos, 406, ypos + 32 + 28 * sourcedisplaymax2)
        End If
        g.DrawLine(thinline, 91, ypos, 91, ypos + 32 + 28 * sourcedisplaymax1)
        g.DrawLine(thinline, 178, ypos, 178, ypos + 32 + 28 * sourcedisplaymax1)
        Dim sourcecounter As Integer
        Dim hoffset As Single = 0
        Dim voffset As Single = 0
        For sourcecounter = 0 To resultdata.source.Count - 1
            ' Sources 0 to 4 go in the left table.
            If sourcecounter < 5 Then
                hoffset = 16
            Else
                ' Sources from index 5 on move to the right table and are lifted by 140 pixels,
                ' which is 5 rows of 28. Index 5 therefore lands on the first row: ypos + 32 + 140
                ' - 140.
                hoffset = 244
                voffset = -140
            End If

            g.DrawString(resultdata.source(sourcecounter).time, ftmenuwesternvalue, sbtextonform, 0 + hoffset, ypos + 32 + 28 * sourcecounter + voffset)
            Dim readingtext As String
            ' The reading is formatted with the source's own display format, so each scan can keep
            ' its own number of decimals.
            variabledisplay(resultdata.source(sourcecounter).reading, resultdata.source(sourcecounter).numformat, readingtext)
            Dim ftEntry As Font = ftmenuwesternvalue
            Dim textwidth As Single = g.MeasureString(readingtext.TrimEnd, ftmenuwesternvalue).Width
            ' A reading wider than 78 pixels is drawn in a font one size smaller so it stays
            ' inside its column.
            If textwidth > 78 Then
                ftEntry = CreateFont("Tahoma", stdfontsize - 1, LogFontWeight.Regular, LogFontQuality.ClearType)
            End If

            g.DrawString(readingtext, ftEntry, sbtextonform, 82 + hoffset, ypos + 32 + 28 * sourcecounter + voffset)
            ' The temperature uses the method's temperature format string.
            g.DrawString(resultdata.source(sourcecounter).temp(0).ToString(resultdata.method.resoltempstring), ftmenuwesternvalue, sbtextonform, 170 + hoffset, ypos + 32 + 28 * sourcecounter + voffset)
        Next

    End Sub

    ''' <summary>
    ''' Runs every 500 ms while the server is on. A client is accepted only when none is held, so a
    ''' second connection waits in the listener's queue until the current one is dropped.
    ''' </summary>
    Public Sub tcpservertimercheckconnection_Tick() Handles tcpservertimercheckconnection.Tick

        If tcpserver.Pending() And IsNothing(mytcpclient) Then
            mytcpclient = tcpserver.AcceptTcpClient
            mytcpstream = mytcpclient.GetStream
        End If

    End Sub

    ''' <summary>
    ''' Fires when no read or write has restarted it for 10 seconds. It closes the stream and the
    ''' client and clears both, which lets the check timer accept the next client.
    ''' </summary>
    Private Sub tcpservertimertimeout_Tick() Handles tcpservertimertimeout.Tick

        If Not mytcpclient Is Nothing Then
            mytcpstream.Close()
            mytcpstream = Nothing
            mytcpclient.Close()
            mytcpclient = Nothing
        End If
        ' Disabled after firing, so it runs once per idle period until TCP traffic enables it
        ' again.
        tcpservertimertimeout.Enabled = False

    End Sub

    Public Function stringarrayiptoipaddress(ByVal stringipaddress() As String) As System.Net.IPAddress

        If stringipaddress(0) <> "" Then
            Dim ipstrbytes() As String
            ipstrbytes = stringipaddress(0).Split(".")
            Dim bytes(3) As Byte
            For ipcounter As Integer = 0 To UBound(ipstrbytes)
                bytes(ipcounter) = ipstrbytes(ipcounter)
            Next
            stringarrayiptoipaddress = New System.Net.IPAddress(bytes)
        Else
            ' An empty string gives IPAddress(0), which is 0.0.0.0.
            stringarrayiptoipaddress = New System.Net.IPAddress(0)
        End If

    End Function

    ''' <summary>
    ''' Same conversion as above, for a single string. Each dotted part goes through VB's implicit
    ''' String-to-Byte conversion, so a part above 255 throws.
    ''' </summary>
    Public Function stringiptoipaddress(ByVal stringipaddress As String) As System.Net.IPAddress

        If stringipaddress <> "" Then
            Dim ipstrbytes() As String
            ipstrbytes = stringipaddress.Split(".")
            Dim bytes(3) As Byte
            For ipcounter As Integer = 0 To UBound(ipstrbytes)
                bytes(ipcounter) = ipstrbytes(ipcounter)
            Next
            stringiptoipaddress = New System.Net.IPAddress(bytes)
        Else
            ' An empty string gives 0.0.0.0.
            stringiptoipaddress = New System.Net.IPAddress(0)
        End If

    End Function

    Public Function GetIPv4Address() As String

        ' The setting ADP600_IPADDRESS (an environment variable), e.g. 127.0.0.1, gives the address.
        GetIPv4Address = Environment.GetEnvironmentVariable("ADP600_IPADDRESS")
        If GetIPv4Address <> "" Then Exit Function
        Try
            ' Looks up the host's own addresses.
            Dim iphe As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
            ' Starts empty, so a host with no IPv4 address gives an empty string.
            GetIPv4Address = String.Empty
            For Each ipaddr As System.Net.IPAddress In iphe.AddressList
                If ipaddr.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    ' Every IPv4 address overwrites the previous one, so the last one in the list
                    ' is returned.
                    GetIPv4Address = ipaddr.ToString()
                End If
            Next
        Catch ex As System.Exception
            GetIPv4Address = "0.0.0.0"
        End Try
    End Function

    Public Function EthernetConnected() As Boolean
        ' With the override set, GetIPv4Address returns that non-empty value, which never equals
        ' the empty comparison string, so the result is True.
        Dim ipaddress As String = If(Environment.GetEnvironmentVariable("ADP600_IPADDRESS") <> "", "", "127.0.0.1")
        ' Only an exact loopback result counts as disconnected, unless ADP600_IPADDRESS sets the address.
        If GetIPv4Address() = ipaddress Then
            EthernetConnected = False
        Else
            EthernetConnected = True
        End If
    End Function

    ''' <summary>
    ''' Starts a listener on port 23, the standard Telnet port, at this host's IPv4 address. It then
    ''' starts the 500 ms accept poll and sets up the 10-second idle timer, disabled until traffic
    ''' starts it. It returns False on any failure.
    ''' </summary>
    Public Function TCPServerStart() As Boolean

        Dim port As Integer = 23

        Try
            Dim ipaddress As IPAddress = IPAddress.Parse(GetIPv4Address())
            tcpserver = New TcpListener(ipaddress, port)
            tcpserver.Start()

            tcpservertimercheckconnection.Interval = 500
            tcpservertimercheckconnection.Enabled = True

            tcpservertimertimeout.Interval = 10000
            ' The idle timer stays off until a read or write enables it, so no client is dropped
            ' before it has exchanged data.
            tcpservertimertimeout.Enabled = False

            TCPServerStart = True
        Catch ex As System.Exception
            TCPServerStart = False
        End Try

    End Function

    ''' <summary>
    ''' Stops the listener and the accept poll. A client that is already connected stays open until
    ''' the idle timer closes it.
    ''' </summary>
    Public Function TCPServerStop() As Boolean

        If Not tcpserver Is Nothing Then
            tcpserver.Stop()
            tcpserver = Nothing
            tcpservertimercheckconnection.Enabled = False
        End If

    End Function

    Public Function TCPDataAvailable() As Boolean

        ' No client means no data. This guard also keeps DataAvailable from being read on Nothing.
        If mytcpstream Is Nothing Then
            TCPDataAvailable = False
            Exit Function
        End If
        Try
            TCPDataAvailable = mytcpstream.DataAvailable
        Catch nullex As NullReferenceException
            TCPDataAvailable = False
        End Try

    End Function

    Public Function TCPReadData() As String

        ' VB array bounds are upper bounds, so the buffer holds 2049 bytes, and one call reads at
        ' most that many.
        Dim bytes(2048) As Byte
        Dim messagereceivedstr As String = ""

        If TCPDataAvailable() Then
            Dim bytesread As Integer = mytcpstream.Read(bytes, 0, bytes.Length)
            ' A non-zero byte count counts as True.
            If bytesread Then
                messagereceivedstr = System.Text.Encoding.ASCII.GetString(bytes, 0, bytesread)
                ' Added to fix serial link terminal program detecting only one char in on send.
                mytcpstream.Write(bytes, 0, bytesread)
            End If
        End If
        ' Turning the timer off and on restarts its 10-second count, so each call counts as
        ' activity, even when nothing was read.
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True

        TCPReadData = messagereceivedstr

    End Function

    ''' <summary>
    ''' Waits up to 10 seconds for data, then reads a single byte. bytes(0) starts at 0, so 0 is
    ''' returned when the read throws.
    ''' </summary>
    Public Function TCPReadByte() As Byte

        Dim bytes(1) As Byte
        bytes(0) = 0
        bytes(1) = 0
        Dim messagereceivedstr As String = ""
        Dim tmr As New Stopwatch
        tmr.Reset()
        tmr.Start()
        ' A busy wait that polls DataAvailable until data arrives or the stopwatch reaches 10000
        ' ms.
        Do Until mytcpstream.DataAvailable Or tmr.ElapsedMilliseconds >= 10000
        Loop

        Dim messagereceived As Integer
        Try
            messagereceived = mytcpstream.Read(bytes, 0, 1)
        Catch ex As System.Exception

        End Try
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True

        Return bytes(0)

    End Function

    ''' <summary>
    ''' Sends the text as ASCII. With no client the stream is Nothing, and the resulting exception
    ''' is caught, so the call does nothing.
    ''' </summary>
    Public Sub TCPWrite(ByVal outstring As String)

        Dim sendbytes() As Byte = System.Text.Encoding.ASCII.GetBytes(outstring)

        Try
            mytcpstream.Write(sendbytes, 0, sendbytes.Length)
        Catch ex As System.Exception

        End Try
        ' Restarts the 10-second idle count, as in TCPReadData.
        tcpservertimertimeout.Enabled = False
        tcpservertimertimeout.Enabled = True

    End Sub

    Public Sub TCPWriteLine(ByVal outstring As String)

        ' Appends a real CR LF pair. This differs from printer text, which carries backslash
        ' escapes that sendstringtoprinter converts.
        TCPWrite(outstring + vbCrLf)

    End Sub

    ''' <summary>
    ''' Fills modpolarimeter.result.user and result.batch according to the GLP settings, asking
    ''' through dialogs where a setting calls for it. It returns False when the user cancels any
    ''' dialog. When results are being collected into statistics and some already exist, both fields
    ''' are set to "-" and True is returned without any dialog.
    ''' </summary>
    Public Function collecttraceabilitydetails(ByVal titleicon As Integer) As Boolean

        collecttraceabilitydetails = True
        Dim curdatetime As DateTime = Now
        ' With stored statistics, starting from False skips both sections below, so their Else
        ' branches set the user and the batch to "-".
        If config.record.mode = classrecord.resultstoragetype.measurement_results And statresults.count > 0 Then
            collecttraceabilitydetails = False
        End If

        ' ----------------------------------------------------------------------------
        '
        ' Collect User Information
        ' -
        If collecttraceabilitydetails And config.glp.loguser <> 0 Then
            ' Mode 3 takes the user from a login. When a user is already logged in and login is
            ' not disabled, that user's name is used without asking.
            If config.glp.loguser = 3 Then
                ' Login counts as disabled when member 2's PIN equals disablingpin. In that case
                ' the login dialog still runs, and member 2 is then made the logged-in user.
                If users.loggedin = USER_NOTLOGGEDIN Or users.member(2).pin = users.disablingpin Then
                    collecttraceabilitydetails = users.login(lang.dialogs(11))
                    modpolarimeter.result.user = users.member(users.loggedin).actualname
                    If users.member(2).pin = users.disablingpin Then
                        users.loggedin = 2
                    End If
                Else
                    modpolarimeter.result.user = users.member(users.loggedin).actualname
                End If
            ElseIf config.glp.loguser = 1 Then
                ' Mode 1 asks for a numeric operator id from 0 to 99. It starts from the previous
                ' value when that value is numeric, and from 0 otherwise.
                Dim lastuser As Integer
                If IsNumeric(modpolarimeter.result.user) Then
                    lastuser = modpolarimeter.result.user
                Else
                    lastuser = 0
                End If
                numin.showdialoglimitedrange(lang.dialogs(11), lang.names(71), lastuser, 128, "", False, False, False, 0, 99, False)
                If numin.action = classnumin.actionresults.entered Then
                    modpolarimeter.result.user = lastuser.ToString
                Else
                    collecttraceabilitydetails = False
                End If
            ElseIf config.glp.loguser = 2 Then
                ' Mode 2 asks for free text up to 24 characters.
                alphain.title = lang.dialogs(11)
                alphain.caption = lang.names(71)
                alphain.maxtextlen = 24
                alphain.allowcase = True
                alphain.lcase = True
                ' Bit 2 of rememberlast pre-fills the last user name, and bit 1 does the same for
                ' the batch below. Otherwise the field starts as "-".
                If (config.glp.rememberlast And 2) <> 0 Then
                    alphain.text = config.glp.lastuser
                Else
                    alphain.text = "-"
                End If
                alphain.showdialog()
                ' Case entry is allowed only for this dialog; it is switched back off for later
                ' users of alphain.
                alphain.allowcase = False
                If alphain.action = classalphain.alphainaction.enter Then
                    modpolarimeter.result.user = alphain.text
                    ' Saves the entered name so a later call can pre-fill it.
                    config.glp.lastuser = modpolarimeter.result.user
                Else
                    collecttraceabilitydetails = False
                End If
            Else
                modpolarimeter.result.user = "-"
            End If
        Else
            modpolarimeter.result.user = "-"
        End If

        ' ----------------------------------------------------------------------------
        '
        ' Collect Batch Information
        ' -
        If collecttraceabilitydetails And config.glp.batch <> 0 Then
            ' Batch mode 2 is free text up to 24 characters, remembered like the user name.
            If config.glp.batch = 2 Then
                alphain.title = lang.dialogs(11)
                alphain.caption = lang.names(70)
                alphain.maxtextlen = 24
                alphain.allowcase = True
                alphain.lcase = True
                If (config.glp.rememberlast And 1) <> 0 Then
                    alphain.text = config.glp.lastbatch
                Else
                    alphain.text = "-"
                End If
                alphain.showdialog()
                alphain.allowcase = False
                If alphain.action = classalphain.alphainaction.enter Then
                    modpolarimeter.result.batch = alphain.text
                    config.glp.lastbatch = modpolarimeter.result.batch
                Else
                    collecttraceabilitydetails = False
                End If
            ElseIf config.glp.batch = 1 Or config.glp.batch = 3 Then
                ' Mode 1 adds one to the batch counter only when auto-increment is on. Mode 3
                ' always adds one.
                If config.glp.autoincr Or config.glp.batch = 3 Then
                    lastbatch += 1
                    ' ADP600 code modifications begin------------------------------------------------------
                    If config.glp.batch = 3 And lastbatch > 9999 Then lastbatch = 0
                    If config.glp.batch = 1 And lastbatch > 32000 Then lastbatch = 0
                    ' ADP600 code modifications end------------------------------------------------------
                End If
                If config.glp.batch = 3 Then
                    numin.showdialoglimitedrange(lang.dialogs(11), lang.names(70), lastbatch, 128, "", False, False, False, 0, 9999, False)
                Else
                    numin.showdialoglimitedrange(lang.dialogs(11), lang.names(70), lastbatch, 128, "", False, False, False, 0, 32000, False)
                End If
                If numin.action = classnumin.actionresults.entered Then
                    If config.glp.batch = 1 Then
                        modpolarimeter.result.batch = numin.value.ToString("0")
                    Else
                        ' Mode 3 builds the batch from the current two-digit year, two-digit
                        ' month, two-digit day, and the entered number padded to four digits. For
                        ' example, entering 42 gives the date digits followed by "0042".
                        modpolarimeter.result.batch = curdatetime.Year.ToString.Substring(2, 2) + curdatetime.Month.ToString("00") + curdatetime.Day.ToString("00") + numin.value.ToString("0000")
                    End If
                    ' Keeps the entered number so the next call increments from it.
                    lastbatch = numin.value
                Else
                    collecttraceabilitydetails = False
                End If
                ' Copies the numeric dialog's outcome onto alphain.action, so code that reads
                ' alphain.action afterwards sees this dialog's result.
                alphain.action = numin.action
            End If
        Else
            modpolarimeter.result.batch = "-"
        End If

        ' Forces success for the statistics case described above, even though the body ran with
        ' collecttraceabilitydetails False.
        If config.record.mode = classrecord.resultstoragetype.measurement_results And statresults.count > 0 Then
            collecttraceabilitydetails = True
        End If

    End Function

    ''' <summary>
    ''' Draws a message box centred horizontally on the screen, with an optional small icon to the
    ''' left of the text. It is centred vertically too, unless manualypos is set.
    ''' </summary>
    Public Sub DrawPopupMessage(ByRef g As Graphics, ByVal text As String, ByRef f As Font, Optional ByVal icon As String = "", Optional ByVal clearbackground As Boolean = True, Optional ByVal whiteonblack As Boolean = False, Optional ByVal drawicononly As Boolean = False, Optional drawborder As Boolean = True, Optional manualypos As Boolean = False, Optional ypos As Integer = 0)

        Dim xincr As Integer
        Dim bmicon As Bitmap
        Dim textsize As SizeF
        Dim padding As Integer = 8
        Dim backcolour As Color
        Dim frontcolour As Color

        ' ---------------------------------------------------------------------------------
        '
        ' Draw popup message
        '

        textsize = g.MeasureString(text, f)
        ' xincr is the space the icon takes to the left of the text. It stays 0 when there is no
        ' icon.
        xincr = 0
        bmicon = Nothing
        backcolour = mainbackcolour
        frontcolour = Color.Black


        If whiteonblack Then
            backcolour = Color.Black
            frontcolour = Color.White
        End If
        ' A non-empty icon string selects either a spinner frame or a fixed warning icon.
        If icon <> "" Then
            If icon.Contains("smallspinner") Then
                bmicon = New Bitmap(16, 16)
                Dim gicon As Graphics

                gicon = Graphics.FromImage(bmicon)
                Dim spinnerres As Image
                ' The spinner variant also sets the box colours: black with white text, grey with
                ' black text, or white with black text. These override whiteonblack.
                If icon.Contains("smallspinnerblack") Then
                    spinnerres = My.Resources.bm_smallspinnerblack
                    backcolour = Color.Black
                    frontcolour = Color.White
                ElseIf icon.Contains("smallspinnergrey") Then
                    spinnerres = My.Resources.bm_smallspinnergrey
                    backcolour = mainbackcolour
                    frontcolour = Color.Black
                Else
                    spinnerres = My.Resources.bm_smallspinnerwhite
                    backcolour = Color.White
                    frontcolour = Color.Black
                End If
                ' The number after the comma picks the frame from a strip of 16-pixel frames. For
                ' example, "smallspinnerwhite,3" copies the 16 pixels that start at x 48.
                gicon.DrawImage(spinnerres, New Rectangle(0, 0, 16, 16), New Rectangle(CInt(icon.Split(",")(1)) * 16, 0, 16, 16), GraphicsUnit.Pixel)

            Else
                bmicon = My.Resources.bm_smallpling
            End If
            ' The box widens by the icon's width plus a 5-pixel gap.
            xincr = bmicon.Width + 5
            textsize.Width += xincr
        End If

        If Not manualypos Then
            ' Centres the text vertically. For example, 20-pixel-high text on the 800-pixel screen
            ' starts at y 390.
            ypos = screenheight / 2 - textsize.Height / 2
        End If

        If Not drawicononly Then
            If clearbackground Then
                ' The box extends 8 pixels of padding beyond the measured text, icon included, on
                ' every side.
                g.FillRectangle(New SolidBrush(backcolour), CSng(screenwidth / 2 - textsize.Width / 2 - padding), ypos - padding, textsize.Width + padding * 2, textsize.Height + padding * 2)
            End If
            If drawborder Then
                g.DrawRectangle(New Pen(frontcolour), CSng(screenwidth / 2 - textsize.Width / 2 - padding), ypos - padding, textsize.Width + padding * 2, textsize.Height + padding * 2)
            End If

            ' The text starts after the icon space, so icon and text together stay centred.
            g.DrawString(text, f, New SolidBrush(frontcolour), screenwidth / 2 - textsize.Width / 2 + xincr, ypos)
        End If
        If icon <> "" Then
            ' The icon sits 2 pixels left of the box's inner edge and 4 pixels below the text top.
            ' With drawicononly it is drawn by itself, for example to animate a spinner over a box
            ' that is already drawn.
            g.DrawImage(bmicon, CSng(screenwidth / 2 - textsize.Width / 2 - 2), ypos + 4)
        End If

    End Sub

    ''' <summary>
    ''' Resizes and centres the picture box to fit the text, up to the screen width less 16 pixels,
    ''' then draws the text with a border, wrapping it inside the box.
    ''' </summary>
    Public Sub drawPopupPicBox(ByRef pic As PictureBox, ByVal text As String, ByRef f As Font)

        Dim g As Graphics
        Dim txtrect As SizeF

        ' ---------------------------------------------------------------------------------
        '
        ' Set text size  and display message
        '
        g = pic.CreateGraphics
        txtrect = g.MeasureString(text, f)

        ' The text is cut with "..." to the screen width less 32 pixels. The box width below is
        ' based on the width measured before this cut.
        trimstring(g, f, text, "...", screenwidth - 32)
        If txtrect.Width < screenwidth - 16 Then
            pic.Width = txtrect.Width + 16
        Else
            pic.Width = screenwidth - 16
        End If
        ' Centres the box on the screen from its new width.
        pic.Left = screenwidth / 2 - pic.Width / 2
        g.Clear(mainbackcolour)
        g.DrawRectangle(New Pen(Color.Black), 0, 0, pic.Width - 1, pic.Height - 1)
        DrawStringLeftAlign(g, text, f, stdbrushblack, New RectangleF(8, 4, pic.Width - 16, pic.Height - 8))

    End Sub

    ''' <summary>
    ''' Draws text wrapped into a box of the given width and 200 pixels high. It returns True when
    ''' the text was wider than the width, meaning it wrapped.
    ''' </summary>
    Public Function wraptext(ByVal text As String, ByVal xpos As Integer, ByVal ypos As Integer, ByVal width As Integer, ByVal font As Font, ByVal brush As Brush, ByVal e As System.Windows.Forms.PaintEventArgs) As Boolean

        Dim rectf As New RectangleF(xpos, ypos, width, 200)
        Dim wordwrapped As Boolean = False

        ' ------------------------------------------------------------------------
        '
        ' Check if word wrapping is needed
        '
        If stringwidth(text, font, e.Graphics) > width Then
            ' A single word with no spaces cannot be wrapped by DrawString, so spaces are inserted
            ' to give it break points.
            If Not text.Contains(" ") Then
                ' ----------------------------------------------------------------
                '
                ' Single word
                '
                Dim phrase As String = ""
                Dim newtext As String = ""
                For cpos As Integer = 0 To text.Length - 1
                    phrase += text.Substring(cpos, 1)
                    ' Each time the characters gathered so far exceed the width less a 20-pixel
                    ' margin, they become one piece, and a space separates it from the next.
                    If stringwidth(phrase, font, e.Graphics) > width - 20 Then
                        If newtext = "" Then
                            newtext = phrase + " "
                        Else
                            newtext += " " + phrase
                        End If
                        phrase = ""
                    End If
                Next
                ' The last piece, which did not reach the limit, is added on the end.
                text = newtext + phrase
            End If
            wordwrapped = True
        End If

        ' DrawString wraps at spaces inside the layout rectangle.
        e.Graphics.DrawString(text, font, brush, rectf)
        Return wordwrapped

    End Function

    ' ---------------------------------------------------------------------------------------------------------------------------------------------
    '
    ' Create human interface dialog functions
    '
    Public Sub selectscale()

        Dim scaleitem As classscales.classscale

        alist.title = lang.names(29)
        alist.topitem = 0
        ' Preselects the position of the method's current scale.
        alist.curpos = scales.findindex(methodtoedit.scale, True)
        alist.showprevcurpos = True
        alist.items.Clear()
        ' The span method offers only the first two scales. Every other method offers all of them.
        If methodtoedit.name <> "span" Then
            For Each scaleitem In scales.items
                alist.items.Add(New classalist.classitem(scaleitem.name, buttoncolouropt, MENUICONS_OPTOFF))
            Next
        Else
            alist.items.Add(New classalist.classitem(scales.items(0).name, buttoncolouropt, MENUICONS_OPTOFF))
            alist.items.Add(New classalist.classitem(scales.items(1).name, buttoncolouropt, MENUICONS_OPTOFF))
        End If

        'ADP600 code modifications begin------------------------------------------------------
        frm_UIListDialog.ShowDialog()
        'ADP600 code modifications end------------------------------------------------------

        If alist.action = classalist.actionresult.selected Then
            ' The scale is stored by the list item's value, which is the scale name added above.
            methodtoedit.scale = alist.items(alist.curpos).value
        End If

    End Sub

    ' ADP600 code modifications begin------------------------------------------------------
    Public Sub selecttc()

        Dim tcitem As classtcs.classtc
        alist.title = lang.names(51)
        alist.curpos = tcs.findindex(methodtoedit.tc)
        alist.topitem = 0
        alist.showprevcurpos = True
        alist.items.Clear()
        If methodtoedit.name <> "span" Then
            For Each tcitem In tcs.items
                alist.items.Add(New classalist.classitem(tcitem.name, buttoncolouropt, MENUICONS_OPTOFF))
            Next
        Else
            alist.items.Add(New classalist.classitem(tcs.items(0).name, buttoncolouropt, MENUICONS_OPTOFF))
            alist.items.Add(New classalist.classitem(tcs.items(1).name, buttoncolouropt, MENUICONS_OPTOFF))
            alist.items.Add(New classalist.classitem(tcs.items(2).name, buttoncolouropt, MENUICONS_OPTOFF))
        End If
        frm_UIListDialog.ShowDialog()
        If alist.action = classalist.actionresult.selected Then

            methodtoedit.tc = alist.items(alist.curpos).ToString
        End If

    End Sub


    'ADP600 code modifications end------------------------------------------------------

    Public Sub selectsettemp()

        numin.showdialoglimitedrange(lang.names(52), lang.names(101), methodtoedit.settemp, 18, "", True, False, False, config.service.mincontroltemp, config.service.maxcontroltemp, False)

        If numin.action = classnumin.actionresults.entered Then
            ' Rounds to one decimal place. For example, 25.04 becomes 25.0.
            methodtoedit.settemp = Math.Round(numin.value, 1)
            ' Check max temp
            If methodtoedit.settemp > config.service.maxcontroltemp Then
                methodtoedit.settemp = config.service.maxcontroltemp
                ' Check min temp
            ElseIf methodtoedit.settemp < config.service.mincontroltemp Then
                methodtoedit.settemp = config.service.mincontroltemp
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lists the available filters as wavelengths with " nm" appended, preselecting the method's
    ''' current one. The chosen wavelength is stored as a number.
    ''' </summary>
    Public Sub selectfilter()

        Dim filters As String()
        Dim filterno As Integer
        Dim curfilter As Integer

        filters = modpolarimeter.galravel.filters.available
        ' The " nm" suffix is for display only.
        For filterno = 0 To filters.Count - 1
            filters(filterno) = filters(filterno) + " nm"
        Next

        ' Falls back to the first filter when the method's wavelength is not found.
        If Not modpolarimeter.galravel.filters.searchwavelength(methodtoedit.wavelength, curfilter) Then
            curfilter = 0
        End If
        alist.autolistfromarray(curfilter, lang.names(234), filters, False, True)
        ' The list is read again before conversion, since the entries shown carry the " nm"
        ' suffix.
        filters = modpolarimeter.galravel.filters.available
        If alist.action = classalist.actionresult.selected Then
            ' The index chosen in the list picks the same position in this list, which gives the
            ' plain number.
            methodtoedit.wavelength = CInt(filters(curfilter))
        End If

    End Sub

    ''' <summary>
    ''' Asks for a whole number of scans between 1 and 10, starting from the method's current value.
    ''' </summary>
    Public Sub selectscans()

        ' enables user to enter the number of scans per read

        numin.caption = lang.names(101)
        numin.title = lang.names(235)
        numin.value = methodtoedit.scans
        numin.dform = 128
        numin.allowdecimal = False
        numin.allowexponent = False
        numin.allowpolarity = False
        numin.note = ""

        numin.showdialoglimitedrange(1, 10, False)

        If numin.action = classnumin.actionresults.entered Then
            methodtoedit.scans = numin.value
        End If

    End Sub

    ''' <summary>
    ''' Maps a percentage onto progress spinner frames 0 to 19. Values outside 0 to 100 are clamped
    ''' to the end frames.
    ''' </summary>
    Public Function searchprogressframe(ByVal percent As Single) As Integer

        Dim result As Integer

        If percent < 0 Then
            result = 0
        ElseIf percent > 100 Then
            result = 19
        Else
            ' Assigning the Double to an Integer rounds to the nearest whole number, with halves
            ' going to the even value. For example, 50% gives 9.5, which becomes frame 10.
            result = percent / 100 * 19
        End If

        searchprogressframe = result

    End Function

    ''' <summary>
    ''' True when every character is a digit from 0 to 9. An empty string also gives True.
    ''' </summary>
    Private Function isonlynumbers(ByVal data As String) As Boolean

        Dim nonumeric As Boolean
        Dim charc As Integer

        If data <> "" Then
            nonumeric = False
            For charc = 0 To data.Length - 1
                If "0123456789".Contains(data.Substring(charc, 1)) = False Then
                    nonumeric = True
                End If
            Next
            isonlynumbers = Not nonumeric
        Else
            isonlynumbers = True
        End If

    End Function

    ''' <summary>
    ''' While user methods are off, the span method takes the same scale and temperature
    ''' compensation as the normal method.
    ''' </summary>
    Public Sub setupzerospanmethods()

        If methods.usemethods = METHOD_NORMAL Then
            methods.items(METHOD_SPAN).scale = methods.items(METHOD_NORMAL).scale
            methods.items(METHOD_SPAN).tc = methods.items(METHOD_NORMAL).tc
        End If

    End Sub

    ''' <summary>
    ''' Parses a fixed "dd/mm/yy HH:mm" or "dd/mm/yy HH:mm:ss" layout by character positions. The
    ''' two-digit year is taken as 2000 plus yy.
    ''' </summary>
    Public Function convertdatestrtodate(ByVal datestr As String, ByRef datevalue As DateTime) As Boolean

        Try
            ' For example, "01/02/99 12:34" gives the 1st day of month 2 in year 2099, at
            ' 12:34:00.
            If datestr.Length = "dd/mm/yy HH:mm".Length Then
                ' "01/02/99 12:34" - no seconds !
                If isonlynumbers(datestr.Substring(6, 2)) And isonlynumbers(datestr.Substring(3, 2)) And _
                   isonlynumbers(datestr.Substring(0, 2)) And isonlynumbers(datestr.Substring(9, 2)) And _
                   isonlynumbers(datestr.Substring(12, 2)) Then
                    ' datevalue is left unchanged when one of the checked fields contains a
                    ' non-digit.
                    datevalue = New DateTime(2000 + CInt(datestr.Substring(6, 2)), CInt(datestr.Substring(3, 2)), CInt(datestr.Substring(0, 2)), _
                                                       CInt(datestr.Substring(9, 2)), CInt(datestr.Substring(12, 2)), 0)
                End If
                convertdatestrtodate = True
            ElseIf datestr.Length = "dd/mm/yy HH:mm:ss".Length Then
                ' "01/02/99 12:34:56" - secs!
                If isonlynumbers(datestr.Substring(6, 2)) And isonlynumbers(datestr.Substring(3, 2)) And _
                   isonlynumbers(datestr.Substring(0, 2)) And isonlynumbers(datestr.Substring(9, 2)) And _
                   isonlynumbers(datestr.Substring(12, 2)) Then
                    datevalue = New DateTime(2000 + CInt(datestr.Substring(6, 2)), CInt(datestr.Substring(3, 2)), CInt(datestr.Substring(0, 2)), _
                                                           CInt(datestr.Substring(9, 2)), CInt(datestr.Substring(12, 2)), CInt(datestr.Substring(15, 2)))
                End If
                convertdatestrtodate = True
            Else
                convertdatestrtodate = False
            End If
        Catch ex As System.Exception
            ' An impossible date, such as month 13, makes the DateTime constructor throw, and the
            ' function returns False.
            convertdatestrtodate = False
        End Try

    End Function

    ''' <summary>
    ''' Works out the display format code for a reading. It starts from the scale's format, adjusts
    ''' for the method's resolution and the reading's sign, then moves decimal places to the integer
    ''' part until the reading fits.
    ''' </summary>
    Public Function calcdform(ByVal sourcemethod As classmethods.classmethod, ByVal newreading As modpolarimeter.classresult.classreading) As Integer

        Dim frontp As Integer
        Dim savedbackp As Integer
        Dim backp As Integer
        Dim sign As Integer
        Dim savedfrontp As Integer

        newreading.numformat = scales.items(scales.findindex(sourcemethod.scale, True)).dform
        ' The format code packs integer digits in bits 0 to 2, a sign flag in bit 3 and decimal
        ' places in bits 4 to 7. variabledisplay decodes the same layout.
        frontp = newreading.numformat And 7
        sign = newreading.numformat And 8
        backp = (newreading.numformat And 240) >> 4
        ' Resolution 1 leaves the format as it is. Each step above 1 moves one digit from the
        ' integer part to the decimals; for example, resolution 2 turns 3 integer digits and 2
        ' decimals into 2 and 3.
        frontp += 1 - sourcemethod.resol
        backp += sourcemethod.resol - 1
        ' A non-negative reading gets one more integer digit and the sign flag set. When that flag
        ' is set, variabledisplay writes no sign column.
        If newreading.reading >= 0 Then
            frontp += 1
            sign = 8
        ElseIf newreading.reading < 0 And newreading.reading > -1 Then
            ' A negative reading between -1 and 0 that has 5 decimals is cut to 4.
            If backp = 5 Then
                backp -= 1
            End If
        End If
        savedfrontp = frontp
        savedbackp = backp
        Dim quitloop As Integer = 0
        ' Each pass compares the reading with the largest value that still rounds inside the
        ' field, 10^front minus half a unit in the last decimal place. While the reading is too
        ' big and decimals remain, one decimal place is moved to the integer part.
        Do Until quitloop <> 0
            Dim xcomp As Double
            xcomp = 10 ^ frontp
            xcomp -= (5 / 10 ^ (backp + 1))
            ' Example: front 4 and back 2 give a limit of 10000 - 0.005 = 9999.995. A reading of
            ' 123456 exceeds that, so the code tries front 5 and back 1 (limit 99999.95), then
            ' front 6 and back 0 (limit 999999.5). The reading then fits.
            If Math.Abs(newreading.reading) >= xcomp Then
                If backp > 0 Then
                    backp -= 1
                    frontp += 1
                Else
                    ' If no decimals are left and the reading still does not fit, the format
                    ' reverts to the values saved before the loop.
                    quitloop = -1
                    frontp = savedfrontp
                    backp = savedbackp
                End If
            Else
                quitloop = -1
            End If
        Loop

        backp <<= 4
        ' Continuing the example, front 6, sign flag 8 and back 0 give 6 Or 8 Or 0 = 14.
        calcdform = frontp Or sign Or backp

    End Function

    Public Sub init7segbitmaps()

        ' ------------------------------------------------------------------------------------
        '
        ' Large size
        '
        Dim destrect As New Rectangle(0, 0, 85, 85)

        ' Glyph indices 0-9 are digits, and 10, 11 and 12 (the dot) are the extra glyph slots. The
        ' second index is the colour variant, matching the BM7SEGLARGE_ constants.
        bm7seglarge(0, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_00
        bm7seglarge(1, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_01
        bm7seglarge(2, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_02
        bm7seglarge(3, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_03
        bm7seglarge(4, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_04
        bm7seglarge(5, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_05
        bm7seglarge(6, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_06
        bm7seglarge(7, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_07
        bm7seglarge(8, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_08
        bm7seglarge(9, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_09
        bm7seglarge(10, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_10
        bm7seglarge(11, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_11
        bm7seglarge(12, 0) = My.Resources.Res_7_Segment.bm_7seglarge_00_dot
        bm7seglarge(0, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_00
        bm7seglarge(1, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_01
        bm7seglarge(2, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_02
        bm7seglarge(3, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_03
        bm7seglarge(4, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_04
        bm7seglarge(5, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_05
        bm7seglarge(6, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_06
        bm7seglarge(7, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_07
        bm7seglarge(8, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_08
        bm7seglarge(9, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_09
        bm7seglarge(10, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_10
        bm7seglarge(11, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_11
        bm7seglarge(12, 1) = My.Resources.Res_7_Segment.bm_7seglarge_01_dot
        bm7seglarge(0, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_00
        bm7seglarge(1, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_01
        bm7seglarge(2, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_02
        bm7seglarge(3, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_03
        bm7seglarge(4, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_04
        bm7seglarge(5, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_05
        bm7seglarge(6, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_06
        bm7seglarge(7, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_07
        bm7seglarge(8, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_08
        bm7seglarge(9, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_09
        bm7seglarge(10, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_10
        bm7seglarge(11, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_11
        bm7seglarge(12, 2) = My.Resources.Res_7_Segment.bm_7seglarge_02_dot
        bm7seglarge(0, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_00
        bm7seglarge(1, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_01
        bm7seglarge(2, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_02
        bm7seglarge(3, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_03
        bm7seglarge(4, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_04
        bm7seglarge(5, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_05
        bm7seglarge(6, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_06
        bm7seglarge(7, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_07
        bm7seglarge(8, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_08
        bm7seglarge(9, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_09
        bm7seglarge(10, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_10
        bm7seglarge(11, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_11
        bm7seglarge(12, 3) = My.Resources.Res_7_Segment.bm_7seglarge_03_dot

        ' ------------------------------------------------------------------------------------
        '
        ' Small size bitmaps
        '

        bm7segsmall(0, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_00
        bm7segsmall(1, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_01
        bm7segsmall(2, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_02
        bm7segsmall(3, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_03
        bm7segsmall(4, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_04
        bm7segsmall(5, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_05
        bm7segsmall(6, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_06
        bm7segsmall(7, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_07
        bm7segsmall(8, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_08
        bm7segsmall(9, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_09
        bm7segsmall(10, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_10
        bm7segsmall(11, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_11
        bm7segsmall(12, 0) = My.Resources.Res_7_Segment.bm_7segsmall_00_dot
        bm7segsmall(0, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_00
        bm7segsmall(1, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_01
        bm7segsmall(2, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_02
        bm7segsmall(3, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_03
        bm7segsmall(4, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_04
        bm7segsmall(5, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_05
        bm7segsmall(6, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_06
        bm7segsmall(7, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_07
        bm7segsmall(8, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_08
        bm7segsmall(9, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_09
        bm7segsmall(10, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_10
        bm7segsmall(11, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_11
        bm7segsmall(12, 1) = My.Resources.Res_7_Segment.bm_7segsmall_01_dot
        bm7segsmall(0, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_00
        bm7segsmall(1, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_01
        bm7segsmall(2, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_02
        bm7segsmall(3, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_03
        bm7segsmall(4, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_04
        bm7segsmall(5, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_05
        bm7segsmall(6, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_06
        bm7segsmall(7, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_07
        bm7segsmall(8, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_08
        bm7segsmall(9, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_09
        bm7segsmall(10, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_10
        bm7segsmall(11, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_11
        bm7segsmall(12, 2) = My.Resources.Res_7_Segment.bm_7segsmall_02_dot
        bm7segsmall(0, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_00
        bm7segsmall(1, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_01
        bm7segsmall(2, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_02
        bm7segsmall(3, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_03
        bm7segsmall(4, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_04
        bm7segsmall(5, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_05
        bm7segsmall(6, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_06
        bm7segsmall(7, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_07
        bm7segsmall(8, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_08
        bm7segsmall(9, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_09
        bm7segsmall(10, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_10
        bm7segsmall(11, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_11
        bm7segsmall(12, 3) = My.Resources.Res_7_Segment.bm_7segsmall_03_dot
        bm7segsmall(0, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_00
        bm7segsmall(1, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_01
        bm7segsmall(2, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_02
        bm7segsmall(3, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_03
        bm7segsmall(4, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_04
        bm7segsmall(5, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_05
        bm7segsmall(6, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_06
        bm7segsmall(7, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_07
        bm7segsmall(8, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_08
        bm7segsmall(9, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_09
        bm7segsmall(10, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_10
        bm7segsmall(11, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_11
        bm7segsmall(12, 4) = My.Resources.Res_7_Segment.bm_7segsmall_04_dot
        bm7segsmall(0, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_00
        bm7segsmall(1, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_01
        bm7segsmall(2, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_02
        bm7segsmall(3, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_03
        bm7segsmall(4, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_04
        bm7segsmall(5, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_05
        bm7segsmall(6, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_06
        bm7segsmall(7, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_07
        bm7segsmall(8, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_08
        bm7segsmall(9, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_09
        bm7segsmall(10, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_10
        bm7segsmall(11, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_11
        bm7segsmall(12, 5) = My.Resources.Res_7_Segment.bm_7segsmall_05_dot
        bm7segsmall(0, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_00
        bm7segsmall(1, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_01
        bm7segsmall(2, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_02
        bm7segsmall(3, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_03
        bm7segsmall(4, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_04
        bm7segsmall(5, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_05
        bm7segsmall(6, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_06
        bm7segsmall(7, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_07
        bm7segsmall(8, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_08
        bm7segsmall(9, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_09
        bm7segsmall(10, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_10
        bm7segsmall(11, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_11
        bm7segsmall(12, 6) = My.Resources.Res_7_Segment.bm_7segsmall_06_dot
        bm7segsmall(0, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_00
        bm7segsmall(1, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_01
        bm7segsmall(2, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_02
        bm7segsmall(3, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_03
        bm7segsmall(4, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_04
        bm7segsmall(5, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_05
        bm7segsmall(6, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_06
        bm7segsmall(7, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_07
        bm7segsmall(8, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_08
        bm7segsmall(9, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_09
        bm7segsmall(10, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_10
        bm7segsmall(11, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_11
        bm7segsmall(12, 7) = My.Resources.Res_7_Segment.bm_7segsmall_07_dot

        ' ----------------------------------------------------------------------------------------------------
        '
        ' Spinner bitmaps
        '
        Dim sourcerect As Rectangle
        ' Each spinner resource is a horizontal strip of 85-pixel frames, so frame n starts at x
        ' 85 times n.
        Dim spinnercounter As Integer = 0

        Do
            sourcerect = New Rectangle(85 * spinnercounter, 0, 85, 85)
            bmspinnersearching(spinnercounter) = New Bitmap(85, 85)
            Dim g2 As Graphics = Graphics.FromImage(bmspinnersearching(spinnercounter))
            g2.DrawImage(My.Resources.bm_spinnerseach, destrect, sourcerect, GraphicsUnit.Pixel)
            g2.Dispose()
            spinnercounter += 1
        Loop Until spinnercounter > 17

        spinnercounter = 0
        Do
            sourcerect = New Rectangle(85 * spinnercounter, 0, 85, 85)
            bmspinnerblank(spinnercounter) = New Bitmap(85, 85)
            Dim g2 As Graphics = Graphics.FromImage(bmspinnerblank(spinnercounter))
            g2.DrawImage(My.Resources.bm_spinnerblank, destrect, sourcerect, GraphicsUnit.Pixel)
            g2.Dispose()
            spinnercounter += 1
        Loop Until spinnercounter > 17

        spinnercounter = 0
        Do
            sourcerect = New Rectangle(85 * spinnercounter, 0, 85, 85)
            bmspinnerhourglass(spinnercounter) = New Bitmap(85, 85)
            Dim g2 As Graphics = Graphics.FromImage(bmspinnerhourglass(spinnercounter))
            g2.DrawImage(My.Resources.bm_spinnerhourglass, destrect, sourcerect, GraphicsUnit.Pixel)
            g2.Dispose()
            spinnercounter += 1
        Loop Until spinnercounter > 17

        spinnercounter = 0
        Do
            sourcerect = New Rectangle(85 * spinnercounter, 0, 85, 85)
            bmspinnerprogress(spinnercounter) = New Bitmap(85, 85)
            Dim g2 As Graphics = Graphics.FromImage(bmspinnerprogress(spinnercounter))
            g2.DrawImage(My.Resources.bm_spinnerprogress, destrect, sourcerect, GraphicsUnit.Pixel)
            g2.Dispose()
            ' The progress spinner has 20 frames, where the other three have 18, matching
            ' searchprogressframe's range of 0 to 19.
            spinnercounter += 1
        Loop Until spinnercounter > 19

    End Sub

    ''' <summary>
    ''' Cuts the header status icons from one resource sheet. Columns 0 to 6 are 10-by-20 cells, and
    ''' column 7 is a 20-by-20 cell at x 70. Rows 0 to 2 are the colour variants that the header
    ''' code picks with its icon numbers.
    ''' </summary>
    Public Sub createpeltiericons()

        Dim sourcerect As Rectangle
        Dim destrect As Rectangle
        Dim x As Integer
        Dim y As Integer
        Dim g As Graphics

        For x = 0 To 7
            For y = 0 To 2
                If x < 7 Then
                    sourcerect = New Rectangle(10 * x, 20 * y, 10, 20)
                    destrect = New Rectangle(0, 0, 10, 20)
                    bm_peltiericons(x, y) = New Bitmap(10, 20)
                Else
                    sourcerect = New Rectangle(70, 20 * y, 20, 20)
                    destrect = New Rectangle(0, 0, 20, 20)
                    bm_peltiericons(x, y) = New Bitmap(20, 20)
                End If
                g = Graphics.FromImage(bm_peltiericons(x, y))
                g.DrawImage(My.Resources.bm_peltiericons, destrect, sourcerect, GraphicsUnit.Pixel)
                g.Dispose()
            Next
        Next

    End Sub

    ''' <summary>
    ''' A reading is valid while its magnitude does not exceed 10 to the power of one more than the
    ''' integer digit count. For example, 3 integer digits allow readings from -10000 to 10000.
    ''' </summary>
    Public Function validreading(ByVal reading As Double, ByVal numformat As Integer) As Boolean

        If reading > 10 ^ ((numformat And 7) + 1) Or reading < (10 ^ ((numformat And 7) + 1)) * -1 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Formats a reading with variabledisplay and then removes every space. For example, " 7.5"
    ''' becomes "7.5".
    ''' </summary>
    Public Function formatreading(ByVal reading As Double, ByVal numformat As Integer) As String

        Dim outputstr As String = ""

        variabledisplay(reading, numformat, outputstr)
        compressstringvalues(outputstr)
        formatreading = outputstr

    End Function

    ''' <summary>
    ''' Formats tf as fixed-width text from a format code: integer digits in bits 0 to 2, a
    ''' no-sign-column flag in bit 3 and decimal places in bits 4 to 6. Leading zeros become spaces,
    ''' and values too big for the field are shown as dashes.
    ''' </summary>
    Public Sub variabledisplay(ByVal tf As Double, ByVal dform As Integer, ByRef outputstr As String)

        Dim q, i As Integer
        Dim p As Double
        Dim sign As Integer
        Dim FrontP As Integer
        Dim BackP As Integer
        Dim OutputBuffer(100) As Byte
        Dim count As Integer = 0

        ' Bit 7 is cleared here and then reused inside the loop as a flag meaning a non-zero digit
        ' has been written. After that, any zero digit prints as "0" instead of a space.
        dform = dform And &H7F
        FrontP = dform And &H7
        ' The integer digit count is limited to 1 to 6.
        If FrontP > 6 Then
            FrontP = 6
        ElseIf FrontP = 0 Then
            FrontP = 1
        End If
        BackP = (dform And &H70) / 16
        ' The sign is noted and tf is made positive, so all digit work below is on the magnitude.
        If tf < 0 Then
            sign = 1
            tf = tf * -1
        Else
            sign = 0
        End If

        ' Adds half a unit in the last decimal place so the digit truncation below rounds. For
        ' example, 1 decimal adds 0.05.
        q = 0
        p = 0.5
        Do Until q >= BackP
            p = p / 10
            q += 1
        Loop
        tf = tf + p
        ' A negative value that rounds to zero loses its minus sign.
        If sign = 1 And tf < p * 2 Then
            sign = 0
        End If

        ' p becomes 10 to the power of the integer digit count, the first value that no longer
        ' fits.
        q = 1
        p = 10
        Do Until q >= FrontP
            p = p * 10
            q += 1
        Loop

        ' Without the flag in bit 3, the first character is a sign column: a space or "-".
        If (dform And &H8) = 0 Then
            If sign = 0 Then
                OutputBuffer(count) = 32
            Else
                OutputBuffer(count) = 45
            End If
            count += 1
        End If
        ' A value too large for the field prints a dash in every digit and decimal position,
        ' keeping the width.
        If tf >= p Then
            q = 1
            Do Until q = FrontP + 1
                OutputBuffer(count) = 45
                count += 1
                q += 1
            Loop
            If BackP Then
                OutputBuffer(count) = 46
                count += 1
                q = 1
                Do Until q = BackP + 1
                    OutputBuffer(count) = 45
                    count += 1
                    q += 1
                Loop
            End If
        Else
            ' Walks the integer digits from the highest place down. A leading zero prints as a
            ' space, except in the last integer position or once an earlier digit was non-zero.
            q = 1
            Do
                p = p / 10
                If tf < p Then
                    If q = FrontP Or (dform And &H80) Then
                        OutputBuffer(count) = 48
                    Else
                        OutputBuffer(count) = 32
                    End If
                    count += 1
                Else
                    ' Adding 48 turns a digit into its character code. The digit times p is then
                    ' taken off tf.
                    i = Fix(tf / p + 48)
                    OutputBuffer(count) = i
                    count += 1
                    tf = tf - (i - 48) * p
                    dform = dform Or &H80
                End If
                q += 1
            Loop Until q = FrontP + 1
            ' The decimals are produced by multiplying by 10 and taking the whole part each time.
            ' Worked example: 7.5 with code 26 (2 digits, flag, 1 decimal) becomes 7.55, then a
            ' space for the tens, "7", ".", "5", giving " 7.5".
            If BackP > 0 Then
                OutputBuffer(count) = 46
                count += 1
                q = 1
                Do
                    tf = tf * 10
                    i = Fix(tf + &H30)
                    OutputBuffer(count) = i
                    count += 1
                    ' Subtracting the character code and adding 48 leaves only the fractional
                    ' part.
                    tf = tf - i + 48
                    q += 1
                Loop Until q = BackP + 1
            End If
        End If
        ' A zero byte marks the end. The loops below stop one byte before it.
        OutputBuffer(count) = 0
        count += 1
        ' If a leading minus is followed by no digit from 1 to 9, as with a rounded zero or an
        ' overflow shown in dashes, the minus becomes a space.
        If OutputBuffer(0) = 45 Then
            Dim neg As Boolean = True
            For q = 1 To count - 2
                If OutputBuffer(q) > 48 And OutputBuffer(q) <= 57 Then
                    neg = False
                End If
            Next
            If neg Then
                OutputBuffer(0) = 32
            End If
        End If
        outputstr = ""
        For q = 0 To count - 2
            outputstr = outputstr + Chr(OutputBuffer(q))
        Next

    End Sub

    ''' <summary>
    ''' Removes every space from s, in place.
    ''' </summary>
    Public Sub compressstringvalues(ByRef s As String)

        Dim temps As String = ""
        Dim ch As Integer

        For ch = 0 To s.Length - 1
            If s.Substring(ch, 1) <> Chr(32) Then
                temps += s.Substring(ch, 1)
            End If
        Next
        s = temps

    End Sub

    ''' <summary>
    ''' Fills bmmenuicons from PNG files cached on the storage card when the cache's version file
    ''' matches MENUICONS_VERSION. Otherwise it cuts every 50-by-50 icon from the menuicons resource
    ''' sheet, writes each one to the cache, and then writes the version file.
    ''' </summary>
    Public Sub setupmenuicons()

        Dim datarect As New Rectangle(0, 0, 50, 50)
        Dim stwatch As New Stopwatch
        Dim cachecurrent As Boolean = False

        stwatch.Reset()
        stwatch.Start()

        ' Any missing cache folder is created, so the rebuild branch can always write its files.
        If Directory.Exists("\SDMemory\ADP600\Cache") Then
            If Directory.Exists("\SDMemory\ADP600\Cache\MenuIcons") Then
                If File.Exists("\SDMemory\ADP600\Cache\MenuIcons\version.dat") Then
                    Dim rdr As New StreamReader("\SDMemory\ADP600\Cache\MenuIcons\version.dat")
                    Dim line As String = rdr.ReadLine()
                    rdr.Close()
                    ' The version file's first line is "MenuIcons " followed by the version.
                    ' Skipping those 10 characters leaves the version to compare; a line shorter
                    ' than 15 characters counts as stale.
                    If line.Length >= 15 Then
                        line = line.Substring(10)
                        If line = MENUICONS_VERSION Then
                            cachecurrent = True
                        End If
                    End If
                End If
            Else
                Directory.CreateDirectory("\SDMemory\ADP600\Cache\MenuIcons")
            End If
        Else
            Directory.CreateDirectory("\SDMemory\ADP600\Cache")
            Directory.CreateDirectory("\SDMemory\ADP600\Cache\MenuIcons")
        End If

        If cachecurrent Then
            Dim x As Integer
            Dim y As Integer
            ' UBound returns the first dimension's upper bound of 36, so icons 0 to 35 are loaded,
            ' in 10 variants each.
            For x = 0 To UBound(bmmenuicons) - 1
                For y = 0 To 9
                    ' The file is read fully into memory first, so the bitmap does not keep the
                    ' cache file open.
                    bmmenuicons(x, y) = New Bitmap(New MemoryStream(File.ReadAllBytes("\SDMemory\ADP600\Cache\MenuIcons\i" + x.ToString("000") + "b" + y.ToString("000") + ".png")))
                Next
            Next

        Else
            Dim bmtype As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png
            Dim xarrayloop As Integer
            Dim yarrayloop As Integer
            Dim g As Graphics
            Dim sourcerect As Rectangle
            For xarrayloop = 0 To UBound(bmmenuicons) - 1
                For yarrayloop = 0 To 9
                    bmmenuicons(xarrayloop, yarrayloop) = New Bitmap(50, 50)
                    g = Graphics.FromImage(bmmenuicons(xarrayloop, yarrayloop))
                    ' In the sheet, rows are icons and columns are variants, each 50 pixels apart.
                    sourcerect = New Rectangle(yarrayloop * 50, xarrayloop * 50, 50, 50)
                    g.DrawImage(My.Resources.menuicons, datarect, sourcerect, GraphicsUnit.Pixel)
                    ' Cache files are named "i", the three-digit icon number, "b", and the
                    ' three-digit variant, for example "i005b002.png".
                    Using fs As FileStream = File.Create("\SDMemory\ADP600\Cache\MenuIcons\i" + xarrayloop.ToString("000") + "b" + yarrayloop.ToString("000") + ".png") : bmmenuicons(xarrayloop, yarrayloop).Save(fs, bmtype) : End Using
                Next
            Next

            ' The version file is written only after every icon has been saved, so an interrupted
            ' rebuild is not taken as current on the next start.
            Dim sw As New StreamWriter("\SDMemory\ADP600\Cache\MenuIcons\version.dat", False)
            sw.WriteLine("MenuIcons " + MENUICONS_VERSION)
            sw.Close()
            Thread.Sleep(250)
        End If

        stwatch.Stop()

    End Sub

    ''' <summary>
    ''' Cuts the 27-by-27 blank button tiles from the resource sheet. The sheet's columns are the
    ''' up, down and disabled states and its rows are the colours; each tile is stored as (colour,
    ''' state).
    ''' </summary>
    Public Sub setupbmbuttonsblank()

        Dim datarect As New Rectangle(0, 0, 27, 27)
        Dim x, y As Integer

        For x = 0 To BUTTON_DOWN
            For y = 0 To BUTTONCOLOUR_BROWN
                bmbuttonsblank(y, x) = New Bitmap(27, 27)
                Dim g As Graphics = Graphics.FromImage(bmbuttonsblank(y, x))
                Dim sourcerect As New Rectangle(x * 27, y * 27, 27, 27)
                g.DrawImage(My.Resources.buttons_blank, datarect, sourcerect, GraphicsUnit.Pixel)
            Next
        Next

    End Sub

    ''' <summary>
    ''' Makes the up and down images of a text button from their two backgrounds. The up image gets
    ''' white text and the down image dark grey text.
    ''' </summary>
    Public Sub drawbuttons(ByRef targetup As Bitmap, ByRef targetdown As Bitmap, ByRef backup As Image, ByRef backdown As Image, ByVal content As String, ByRef textfont As Font, Optional ByVal minicontent As String = "")

        drawbutton(targetup, backup, content, sbenabledtext, textfont, minicontent)
        drawbutton(targetdown, backdown, content, sbdisabledtext, textfont, minicontent)

    End Sub

    ''' <summary>
    ''' Creates a bitmap the size of the picture box, draws the button into it with the Bitmap
    ''' overload, and then shows it in the box.
    ''' </summary>
    Public Sub drawiconbutton(ByRef picTarget As PictureBox, ByVal buttonstate As Integer, ByVal buttontext As String, ByVal buttonicon As Integer, ByVal iconleft As Boolean, ByVal buttoncolour As Integer)

        Dim targetbm As Bitmap
        targetbm = New Bitmap(picTarget.Width, picTarget.Height)
        drawiconbutton(targetbm, buttonstate, buttontext, buttonicon, iconleft, buttoncolour)
        picTarget.Image = targetbm

    End Sub

    ''' <summary>
    ''' Shows newimage in pic and disposes the image it replaces, which must be pic's own (made
    ''' for it alone, not kept or shared elsewhere).
    ''' </summary>
    Public Sub replaceimage(ByVal pic As PictureBox, ByVal newimage As Image)
        Dim oldimage As Image = pic.Image
        pic.Image = newimage
        If oldimage IsNot Nothing Then oldimage.Dispose()
    End Sub

    ''' <summary>
    ''' Turns the decimal places of a format code into a .NET number format. For example, code 0x23
    ''' has 2 decimals and gives "0.00". A code of 255 gives an empty format.
    ''' </summary>
    Public Function dformToStringFormat(ByVal dform As Integer) As String

        If dform = 255 Then
            dformToStringFormat = ""
            Exit Function
        End If

        Dim rounding As Integer = (dform And &HF0) / 16
        If rounding Then
            dformToStringFormat = "0." + StrDup(rounding, "0")
        Else
            dformToStringFormat = "0"
        End If

    End Function

    ''' <summary>
    ''' Removes the last noofcharacters characters. For example, "abcdef" with 2 gives "abcd". A
    ''' string no longer than the count is returned whole, so "ab" with 2 stays "ab".
    ''' </summary>
    Public Function trimendofstring(ByVal target As String, ByVal noofcharacters As Integer) As String

        If target.Length > noofcharacters Then
            trimendofstring = target.Substring(0, target.Length - noofcharacters)
        Else
            trimendofstring = target
        End If


    End Function

    ''' <summary>
    ''' Removes one character at a time until the text fits maxwidth in the given font, and returns
    ''' how many were removed. The left option keeps the start of the text and the right option
    ''' keeps its end.
    ''' </summary>
    Public Function trimstring(ByRef target As String, ByVal source As String, ByVal maxwidth As Integer, ByVal trimside As enumtrimside, ByRef curfont As Font, ByRef g As Graphics) As Integer

        Dim originallength As Integer = source.Length
        Dim trimmedchars As Integer = 0

        target = source
        ' The length test stops the loop once the text is used up.
        While source.Length > 0 And stringwidth(target, curfont, g) > maxwidth
            If trimside = enumtrimside.left Then
                target = target.Substring(0, target.Length - 1)
            Else
                target = target.Substring(1)
            End If
            trimmedchars += 1
        End While
        Return trimmedchars

    End Function

    ''' <summary>
    ''' Breaks text into lines of at most maxwidth by putting a carriage return in place of a space.
    ''' Text that already fits is returned unchanged, and a word too long for a line is cut with
    ''' "...", which ends the text at that word.
    ''' </summary>
    Public Function trimstringbyword(ByVal source As String, ByVal maxwidth As Integer, ByRef curfont As Font, ByRef g As Graphics) As String

        Dim originallength As Integer = source.Length
        Dim trimmedchars As Integer = 0
        Dim chpos As Integer = 1
        Dim lastpos As Integer = 0
        Dim nextpos As Integer = 0
        Dim phrase As String = ""
        Dim textwidth As Single

        textwidth = g.MeasureString(source, curfont).Width
        If textwidth < maxwidth Then
            Return source
        End If

        If Not source.Contains(" ") Then
            ' There is no space in the string
            Dim phrasetrim As String = source

            trimstring(g, curfont, phrasetrim, "...", maxwidth)
            Return phrasetrim
        End If

        ' Grows a phrase from the start of the current line one character at a time and measures
        ' it.
        While chpos < source.Length
            phrase = source.Substring(lastpos, chpos - lastpos + 1)
            textwidth = g.MeasureString(phrase, curfont).Width
            nextpos = chpos
            If textwidth > maxwidth Then
                If Not phrase.Contains(" ") Then
                    ' This phrase has to be just one word
                    Dim phrasetrim As String = phrase

                    trimstring(g, curfont, phrasetrim, "...", maxwidth)
                    Return phrasetrim
                End If
                ' On overflow, steps back to the last space, which is where the line will break.
                While Not source.Substring(chpos, 1) = " " And chpos > 1
                    chpos -= 1
                End While
                If chpos > 1 Then
                    ' check something hasn't gone stupid...
                    If chpos < source.Length Then
                        ' The space is replaced by a carriage return, and the next line starts
                        ' just after it.
                        source = source.Substring(0, chpos) + vbCr + source.Substring(chpos + 1)
                        chpos += 1
                        lastpos = chpos
                    End If
                Else
                    ' oh dear the text is just too long without spaces to break out early
                    chpos = nextpos
                    source = source.Substring(0, chpos) + vbCr + source.Substring(chpos + 1)
                    chpos += 1
                    lastpos = chpos
                End If
            End If
            chpos += 1
        End While

        Return source

    End Function

    ''' <summary>
    ''' Cuts characters from the end until the text plus "..." fits maxwidth, then appends "...".
    ''' Text that already fits is left unchanged.
    ''' </summary>
    Public Sub trimstring(ByRef g As Graphics, ByRef f As Font, ByRef s As String, ByVal trimaddstring As String, ByVal maxwidth As Integer)

        Dim tmptrimsize As SizeF
        Dim tmpsize As SizeF = g.MeasureString(s, f)

        If tmpsize.Width > maxwidth Then
            tmptrimsize = g.MeasureString("...", f)
            Do
                s = s.Substring(0, s.Length - 1)
                tmpsize = g.MeasureString(s, f)
            Loop Until tmptrimsize.Width + tmpsize.Width <= maxwidth
            s = s + "..."
        End If

    End Sub

    ''' <summary>
    ''' The measured width is converted to Integer, so it is rounded to whole pixels.
    ''' </summary>
    Public Function stringwidth(ByRef source As String, ByRef curfont As Font, ByRef g As Graphics) As Integer

        stringwidth = g.MeasureString(source, curfont).Width

    End Function

    ''' <summary>
    ''' Keeps the selected row of a disabled list (saved results, system log) in view and in the
    ''' highlight colours.
    ''' </summary>
    Public Sub showselectedrow(ByVal sender As Object, ByVal e As ListViewItemSelectionChangedEventArgs)
        e.Item.BackColor = If(e.IsSelected, SystemColors.Highlight, e.Item.ListView.BackColor)
        e.Item.ForeColor = If(e.IsSelected, SystemColors.HighlightText, e.Item.ListView.ForeColor)
        If e.IsSelected Then e.Item.EnsureVisible()
    End Sub

    ''' <summary>
    ''' Draws text in a rectangle as lines broken at spaces. It builds each line from the longest
    ''' prefix that fits and splits an over-long word where it overflows. DrawString then wraps the
    ''' result at those spaces inside the rectangle.
    ''' </summary>
    Public Sub DrawStringLeftAlign(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByRef b As SolidBrush, ByRef r As RectangleF)

        Dim chc As Integer
        Dim tempstr As String = ""

        If stringwidth(s, f, g) > r.Width Then
            While stringwidth(s, f, g) > r.Width
                chc = 0
                ' Finds the first prefix length that no longer fits. Stepping back one gives the
                ' longest prefix that does fit.
                While chc < s.Length - 1
                    If stringwidth(s.Substring(0, chc), f, g) < r.Width Then
                        chc += 1
                    Else
                        Exit While
                    End If
                End While
                chc -= 1
                ' With no space in the fitting prefix, the word is split at the width limit and a
                ' space is added so DrawString breaks there.
                If Not s.Substring(0, chc).Contains(" ") Then
                    ' Word too long to display
                    tempstr += s.Substring(0, chc) + " "
                Else
                    ' Otherwise the code goes back to the last space in the prefix, and the line
                    ' ends there.
                    For chc = chc To 0 Step -1
                        If s.Substring(chc, 1) = " " Then
                            Exit For
                        End If
                    Next
                    tempstr += s.Substring(0, chc) + " "
                    chc += 1
                End If
                s = s.Substring(chc)
            End While
            tempstr += s.Substring(0, s.Length)
        Else
            tempstr = s
        End If
        ' NoClip lets characters that run slightly past the rectangle still be drawn.
        g.DrawString(tempstr, f, b, r, New StringFormat(StringFormatFlags.NoClip))

    End Sub

    ''' <summary>
    ''' Cuts the text with "..." to the rectangle width and draws it right-aligned, so it ends at
    ''' the rectangle's right edge.
    ''' </summary>
    Public Sub DrawStringRightAlign(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByRef b As SolidBrush, ByRef r As RectangleF)

        Dim textsize As SizeF
        Dim stringFormat As New StringFormat()

        textsize = g.MeasureString(s, f)

        stringFormat.Alignment = StringAlignment.Far

        trimstring(g, f, s, "...", r.Width)
        textsize = g.MeasureString(s, f)
        ' With Far alignment and a single point, DrawString places the end of the text at that
        ' point.
        g.DrawString(s, f, b, r.X + r.Width, r.Y, stringFormat)

    End Sub

    ''' <summary>
    ''' Cuts the text with "..." to r.Width and centres it on r.X, which is used as the centre line,
    ''' not the left edge.
    ''' </summary>
    Public Sub DrawStringCenterAlign(ByRef g As Graphics, ByVal s As String, ByRef f As Font, ByRef b As Brush, ByRef r As RectangleF)

        Dim textsize As SizeF

        textsize = g.MeasureString(s, f)
        trimstring(g, f, s, "...", r.Width)
        textsize = g.MeasureString(s, f)
        g.DrawString(s, f, b, r.X - textsize.Width / 2, r.Y)

    End Sub

    ''' <summary>
    ''' Draws the header's user box: green when someone is logged in or login is disabled, amber
    ''' otherwise. It shows the user's own picture when there is one, or a generic user icon from
    ''' the icon sheet.
    ''' </summary>
    Public Sub drawHeaderUserLoggedIn(ByRef g As Graphics)

        Dim iconsheety As Integer

        Dim logindisabled As Boolean = False
        ' member(2) is read only when there are at least three members.
        If users.member.Count > 2 Then
            If users.member(2).pin = users.disablingpin Then
                logindisabled = True
            End If
        End If
        If Not users.loggedin = USER_NOTLOGGEDIN Or logindisabled Then
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_SUCCESS), 0, 0, 31, 39)
            ' The generic icon is cut from row y 40 of the icon sheet for the green state, or from
            ' y 20 for the amber one.
            iconsheety = 40
        Else
            g.FillRectangle(New SolidBrush(COLOUR_HEADER_WARNING), 0, 0, 31, 39)
            iconsheety = 20
        End If
        If users.member.Count > 0 AndAlso Not users.member(users.loggedin).idbitmap Is Nothing Then
            g.DrawImage(users.member(users.loggedin).idbitmap, 0, 0)
        Else
            Dim datarect As Rectangle
            datarect = New Rectangle(0, iconsheety, 14, 20)      'offset on bitmap for icon to extract from
            Dim framerect As New Rectangle(9, 14, 14, 20)  'offset on header for location of icon
            g.DrawImage(My.Resources.bm_usericons, framerect, datarect, GraphicsUnit.Pixel)
        End If

    End Sub

    ''' <summary>
    ''' Asks for a login and checks that the user holds the required right. When login is disabled,
    ''' a request for the DATA right passes straight away as member 2 without any dialog.
    ''' </summary>
    Public Function login(ByVal requiredright As classusers.enumrights) As Boolean

        Dim passedtest As Boolean = False
        Dim userdatachosen As Boolean = False

        login = False
        If requiredright = classusers.enumrights.DATA Then
            If users.member(2).pin = users.disablingpin Then
                userdatachosen = True
                users.loggedin = 2
                passedtest = True
            End If
        End If
        If Not userdatachosen Then
            If users.login(menus.title) Then
                ' Rights are bit values, so And against the required right is non-zero only when
                ' the user holds it.
                If users.member(users.loggedin).rights And requiredright Then
                    passedtest = True
                Else
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) + lang.dialogs(129), lang.keyrefs(1) + ",,,", 1, False, False, False)
                End If
            End If
        End If

        login = passedtest

    End Function

    ''' <summary>
    ''' Draws the temperature part of the header: a background coloured by the temperature
    ''' controller's state, a status icon, and either a small temperature trace or the set and
    ''' measured temperatures as text.
    ''' </summary>
    Public Sub drawHeaderPeltierData(ByRef g As Graphics)

        ' Static values survive between calls. iconcounter steps the unstable animation on by one
        ' frame per call, and probeerrorlogged keeps a probe error from being logged again on
        ' every redraw.
        Static iconcounter As Integer = 0
        Static probeerrorlogged As Boolean = False

        Dim backcolour As Color
        Dim backbrush As SolidBrush
        Dim frame As Integer = -1
        Dim IconNo As Integer
        backcolour = COLOUR_PALETTE_XYLEMGREEN


        ' The status is recalculated only when temperature control is on. Otherwise the last
        ' status is drawn.
        If config.temp.mode Then
            digitec.calcstatus()
        End If
        ' IconNo is the icon row: 2 is green, 1 is amber and 0 is red, matching the header
        ' background.
        If digitec.status = modpolarimeter.classDigiTEC.statuses.stable Then
            backbrush = New SolidBrush(COLOUR_HEADER_SUCCESS)
            IconNo = 2
        ElseIf digitec.status = modpolarimeter.classDigiTEC.statuses.unstable Or digitec.status = modpolarimeter.classDigiTEC.statuses.startingup Or digitec.status = modpolarimeter.classDigiTEC.statuses.notready Then
            backbrush = New SolidBrush(COLOUR_HEADER_WARNING)
            IconNo = 1
        Else
            backbrush = New SolidBrush(COLOUR_HEADER_DANGER)
            IconNo = 0
        End If
        g.FillRectangle(backbrush, 0, 43, 130, 31)
        g.DrawImage(bm_peltiericons(0, IconNo), 8, 49)
        Select Case digitec.status
            Case modpolarimeter.classDigiTEC.statuses.stable
                frame = 5
            Case modpolarimeter.classDigiTEC.statuses.notready, modpolarimeter.classDigiTEC.statuses.errors
                ' notready usually means that it's switched off
                frame = 6
            Case modpolarimeter.classDigiTEC.statuses.unstable
                ' While unstable, frames 1 to 4 are shown in turn on successive calls, and the
                ' counter wraps back to 0 after 3.
                If iconcounter = 0 Then
                    frame = 1
                ElseIf iconcounter = 1 Then
                    frame = 2
                ElseIf iconcounter = 2 Then
                    frame = 3
                Else
                    frame = 4
                End If
                iconcounter += 1
                If iconcounter > 3 Then
                    iconcounter = 0
                End If
            Case Else
                frame = 1
        End Select
        g.DrawImage(bm_peltiericons(frame, IconNo), 20, 49)
        If digitec.status = modpolarimeter.classDigiTEC.statuses.errors Then
            g.DrawString("Check probes", ftsmallnarrowfont, New SolidBrush(Color.White), 34, 48)
            ' The error is logged once. The flag is cleared again by the text display branch
            ' below.
            If Not probeerrorlogged Then
                syslog.add(SYSLOG_ERROR, "Temperature probe error.")
                probeerrorlogged = True
            End If
        Else
            'ADP600 code modifications begin------------------------------------------------------
            If config.service.tempminitrace Then
                ' Display a graph of the recent temperature data
                Dim graphiconwidth As Integer = 34
                Dim tracepen As New Pen(Color.White, 2)
                Dim tracebm As New Bitmap(130 - graphiconwidth, 31)
                Dim tempg As Graphics = Graphics.FromImage(tracebm)
                ' No more points are drawn than the 96-pixel trace width: 130 less the 34-pixel
                ' icon area.
                Dim notemps As Integer = digitec.noofprevioustemps
                If notemps > 130 - graphiconwidth Then
                    notemps = 130 - graphiconwidth
                End If
                tempg.Clear(backbrush.Color)
                ' Setup range 
                Dim mintemp As Single = digitec.previoustemps(0, 0)
                Dim maxtemp As Single = digitec.previoustemps(0, 0)
                ' Finds the lowest and highest of the recent temperatures.
                For temploop As Integer = 1 To notemps - 1
                    If digitec.previoustemps(0, temploop) < mintemp Then
                        mintemp = digitec.previoustemps(0, temploop)
                    ElseIf digitec.previoustemps(0, temploop) > maxtemp Then
                        maxtemp = digitec.previoustemps(0, temploop)
                    End If
                Next
                ' The range is widened to at least the setpoint plus or minus twice ticktol. For
                ' example, setpoint 20.0 and ticktol 0.1 give at least 19.8 to 20.2.
                If mintemp > digitec.setpoint - (digitec.ticktol * 2) Then
                    mintemp = digitec.setpoint - (digitec.ticktol * 2)
                End If
                If maxtemp < digitec.setpoint + (digitec.ticktol * 2) Then
                    maxtemp = digitec.setpoint + (digitec.ticktol * 2)
                End If
                ' reverse y axis as 0,0 is top left of triangle
                Dim setpmax As Integer = 30 - (((digitec.setpoint + digitec.ticktol) - mintemp) / (maxtemp - mintemp) * 30)
                ' Temperatures map onto a 0 to 30 pixel height with y reversed, since y 0 is the
                ' top. In the example above, the setpoint line sits near y 15, at mid-height.
                Dim setp As Integer = 30 - (((digitec.setpoint) - mintemp) / (maxtemp - mintemp) * 30)
                Dim setpmin As Integer = 30 - (((digitec.setpoint - digitec.ticktol) - mintemp) / (maxtemp - mintemp) * 30)
                If setpmax < 0 Then setpmax = 0
                If setpmax > 30 Then setpmax = 30
                If setp < 0 Then setp = 0
                If setp > 30 Then setp = 30
                If setpmin < 0 Then setpmin = 0
                If setpmin > 30 Then setpmin = 30
                ' Dotted lines, one pixel in every two across the trace, mark the setpoint and the
                ' setpoint plus and minus ticktol.
                For xpos As Integer = 0 To ((130 - graphiconwidth) / 2) - 1
                    tracebm.SetPixel(xpos * 2, setpmax, Color.White)
                    tracebm.SetPixel(xpos * 2, setp, Color.White)
                    tracebm.SetPixel(xpos * 2, setpmin, Color.White)
                Next
                ' Each pair of neighbouring points is joined by a line one pixel apart in x.
                If notemps > 2 Then
                    For tempcount As Integer = 0 To notemps - 2
                        Dim y1 As Integer = 30 - ((digitec.previoustemps(0, tempcount) - mintemp) / (maxtemp - mintemp) * 30)
                        Dim y2 As Integer = 30 - ((digitec.previoustemps(0, tempcount + 1) - mintemp) / (maxtemp - mintemp) * 30)
                        If y1 < 0 Then y1 = 0
                        If y1 > 30 Then y1 = 30
                        tempg.DrawLine(tracepen, tempcount, y1, tempcount + 1, y2)
                    Next
                End If
                Dim sptext As String = digitec.setpoint.ToString("0.0") + "A"
                Dim s As SizeF = tempg.MeasureString(sptext, ftsmallnarrowfont)
                ' Both texts end at x 79 of the trace bitmap, right-aligned by their measured
                ' width, and are outlined in the background colour.
                drawStringGlow(tempg, sptext, ftsmallnarrowfont, New SolidBrush(Color.White), CInt(79 - s.Width), -2, backbrush.Color, False)
                Dim pvtemptext As String = digitec.tempdegc(0).ToString("0.00")
                s = tempg.MeasureString(pvtemptext, ftsmallnarrowfont)
                drawStringGlow(tempg, pvtemptext, ftsmallnarrowfont, New SolidBrush(Color.White), CInt(79 - s.Width), 12, backbrush.Color, False)
                ' The trace bitmap is drawn just right of the icon area, at x 34 of the header.
                g.DrawImage(tracebm, graphiconwidth, 43)
            Else
                probeerrorlogged = False
                Dim tempsptext As String = "--.-"
                ' Shows the selected method's set temperature, or "--.-" while no valid method is
                ' selected.
                If Not methods Is Nothing Then
                    If methods.selected < methods.items.Count Then
                        tempsptext = methods.items(methods.selected).settemp.ToString("0.0")
                    End If
                End If
                g.DrawString(tempsptext, ftsmallnarrowfont, New SolidBrush(Color.White), 38, 48)
                tempsptext = "-.--"
                ' -99 means there is no measured temperature, and "-.--" is shown instead.
                If digitec.tempdegc(0) <> -99 Then
                    tempsptext = digitec.tempdegc(0).ToString("0.00")
                End If
                g.DrawString(tempsptext, ftsmallnarrowfont, New SolidBrush(Color.White), 76, 48)
            End If
            'ADP600 code modifications end------------------------------------------------------
        End If


    End Sub

    ''' <summary>
    ''' Draws the clock box in the given background colour. The icon row follows the colour, using
    ''' the same 2, 1 and 0 numbering as the temperature header.
    ''' </summary>
    Public Sub drawHeaderTime(ByRef g As Graphics, ByVal backcolour As Color, Optional ByVal timeonly As Boolean = False)

        Dim iconno As Integer
        Dim curdate As Date = Now
        Dim timeyadjust As Integer = 0

        If backcolour = COLOUR_HEADER_SUCCESS Then
            iconno = 2
        ElseIf backcolour = COLOUR_HEADER_WARNING Then
            iconno = 1
        Else
            iconno = 0
        End If
        ' timeonly moves the clock 19 pixels down.
        If timeonly Then
            timeyadjust = 19
        End If
        ' With CFR enabled, the box starts at x 35, which leaves the 31-pixel user box drawn by
        ' drawHeaderUserLoggedIn visible. Otherwise the clock fills the whole 130-pixel panel from
        ' x 0.
        If instrument.cfrenabled Then

            g.FillRectangle(New SolidBrush(backcolour), 35, 0, 93 + 2, 39)
            g.DrawImage(bm_peltiericons(7, iconno), 44, 13 + timeyadjust)
            g.DrawString(curdate.Hour.ToString("00") + ":" + curdate.Minute.ToString("00"), ftsmallnarrowfont, New SolidBrush(Color.White), 76, 13 + timeyadjust)

        Else

            g.FillRectangle(New SolidBrush(backcolour), 0, 0, 128 + 2, 39)
            g.DrawImage(bm_peltiericons(7, iconno), 8, 13 + timeyadjust)
            g.DrawString(curdate.Hour.ToString("00") + ":" + curdate.Minute.ToString("00"), ftsmallnarrowfont, New SolidBrush(Color.White), 36, 13 + timeyadjust)

        End If

    End Sub

    ''' <summary>
    ''' Fills the same 95-pixel band as the CFR clock box and centres the given text in it. The icon
    ''' number is worked out but never drawn.
    ''' </summary>
    Public Sub drawHeaderTimeWarning(ByRef g As Graphics, ByVal backcolour As Color, ByVal text As String)

        Dim iconno As Integer
        Dim curdate As Date = Now

        If backcolour = COLOUR_HEADER_SUCCESS Then
            iconno = 2
        ElseIf backcolour = COLOUR_HEADER_WARNING Then
            iconno = 1
        Else
            iconno = 0
        End If
        g.FillRectangle(New SolidBrush(backcolour), 35, 0, 93 + 2, 39)
        g.DrawString(text, ftsmallnarrowfont, New SolidBrush(Color.White), 35 + ((95 - g.MeasureString(text, ftsmallnarrowfont).Width) / 2), 13)

    End Sub

    ''' <summary>
    ''' Reads one of a blank tile's colours by sampling a pixel: the centre (13,13) for the face, or
    ''' the middle of the top, left, bottom or right edge.
    ''' </summary>
    Public Function buttoncolours(ByVal buttoncolour As Integer, ByVal buttonstate As Integer, ByVal part As buttonpart) As Color

        Select Case part
            Case buttonpart.face
                buttoncolours = bmbuttonsblank(buttoncolour, buttonstate).GetPixel(13, 13)
            Case buttonpart.top
                buttoncolours = bmbuttonsblank(buttoncolour, buttonstate).GetPixel(13, 0)
            Case buttonpart.left
                buttoncolours = bmbuttonsblank(buttoncolour, buttonstate).GetPixel(0, 13)
            Case buttonpart.bottom
                buttoncolours = bmbuttonsblank(buttoncolour, buttonstate).GetPixel(13, 26)
            Case Else
                buttoncolours = bmbuttonsblank(buttoncolour, buttonstate).GetPixel(26, 13)
        End Select

    End Function

    Public Enum buttonpart As Byte
        face = 0
        top = 1
        left = 2
        bottom = 3
        right = 4
    End Enum

    ''' <summary>
    ''' Stretches a 27-by-27 blank tile to the target size. The four 13-by-13 corners are copied as
    ''' they are, the middle is filled with the face colour, and 2-pixel edges are filled with
    ''' colours sampled from the tile. The target needs to be at least 26 pixels each way.
    ''' </summary>
    Public Sub drawblankbutton(ByRef targetbm As Bitmap, ByRef sourcebm As Bitmap)

        Dim target As Graphics
        Dim CF As New Color
        Dim CT As New Color
        Dim CL As New Color
        Dim CB As New Color
        Dim CR As New Color
        Dim datarect As Rectangle
        Dim sourcerect As Rectangle

        ' Target colours on logo
        CF = sourcebm.GetPixel(13, 13)
        CT = sourcebm.GetPixel(13, 0)
        CL = sourcebm.GetPixel(0, 13)
        CB = sourcebm.GetPixel(13, 26)
        CR = sourcebm.GetPixel(26, 13)

        target = Graphics.FromImage(targetbm)
        ' Clearing to the face colour fills the middle that the corners and edges do not cover.
        target.Clear(CF)

        ' CORNERS

        ' (upper left)
        datarect = New Rectangle(0, 0, 13, 13)
        sourcerect = New Rectangle(0, 0, 13, 13)
        target.DrawImage(sourcebm, datarect, sourcerect, GraphicsUnit.Pixel)

        ' (upper right)
        datarect = New Rectangle(targetbm.Width - 13, 0, 13, 13)
        ' The source's right and bottom corners start at 14, which skips the tile's middle column
        ' and row of pixels.
        sourcerect = New Rectangle(14, 0, 13, 13)
        target.DrawImage(sourcebm, datarect, sourcerect, GraphicsUnit.Pixel)

        ' (lower left)
        datarect = New Rectangle(0, targetbm.Height - 13, 13, 13)
        sourcerect = New Rectangle(0, 14, 13, 13)
        target.DrawImage(sourcebm, datarect, sourcerect, GraphicsUnit.Pixel)

        ' (lower right)
        datarect = New Rectangle(targetbm.Width - 13, targetbm.Height - 13, 13, 13)
        sourcerect = New Rectangle(14, 14, 13, 13)
        target.DrawImage(sourcebm, datarect, sourcerect, GraphicsUnit.Pixel)


        ' SIDES

        target.FillRectangle(New SolidBrush(CT), 13, 0, targetbm.Width - 26, 2)
        ' Each side band runs between the corners, so its length is the target size less 26.
        target.FillRectangle(New SolidBrush(CL), 0, 13, 2, targetbm.Height - 26)
        target.FillRectangle(New SolidBrush(CB), 13, targetbm.Height - 2, targetbm.Width - 26, 2)
        target.FillRectangle(New SolidBrush(CR), targetbm.Width - 2, 13, 2, targetbm.Height - 26)
        target.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a blank button face and centres the text on it with a darker outline. Optional mini
    ''' text goes in grey at the bottom right, 10 pixels in from the edges.
    ''' </summary>
    Public Sub drawbutton(ByRef targetbm As Bitmap, ByRef backbm As Bitmap, ByVal content As String, ByRef textcolour As SolidBrush, ByRef textfont As Font, Optional ByVal minicontent As String = "")

        Dim target As Graphics = Graphics.FromImage(targetbm)
        Dim textsize As SizeF = target.MeasureString(content, textfont)
        Dim backcolour As Color

        ' The outline colour is based on the tile's face colour, sampled at its centre.
        backcolour = backbm.GetPixel(13, 13)
        target = Graphics.FromImage(targetbm)
        drawblankbutton(targetbm, backbm)
        textsize = target.MeasureString(content, textfont)
        drawStringGlow(target, content, textfont, textcolour, (targetbm.Width - textsize.Width) / 2, (targetbm.Height - textsize.Height) / 2, backcolour, True)
        If Not minicontent = "" Then
            Dim minifont As New Font("Arial", 10, FontStyle.Bold)
            textsize = target.MeasureString(minicontent, minifont)
            drawStringGlow(target, minicontent, minifont, New SolidBrush(Color.Gray), targetbm.Width - textsize.Width - 10, targetbm.Height - textsize.Height - 10, backcolour, True)
        End If
        target.Dispose()

    End Sub

    ''' <summary>
    ''' Labels menu buttons by keypad number: index 10 is shown as "0." and indexes above 10 get no
    ''' label. It can also draw a 50-by-50 id picture at the right, inside an inset frame.
    ''' </summary>
    Public Sub drawmenuiconbutton(ByRef bmtarget As Bitmap, ByVal buttonicon As Integer, ByVal colour As Integer, ByVal buttonstate As Integer, ByVal text As String, ByVal indexno As Integer, ByRef ft As Font, Optional ByVal padding As Integer = 20, Optional ByRef idbitmap As Bitmap = Nothing)

        Dim indextext As String = ""
        If indexno = 10 Then
            indexno = 0
        End If
        If indexno < 10 Then
            indextext = Chr(48 + indexno) + "."
        End If
        drawmenuiconbutton(bmtarget, buttonicon, colour, buttonstate, text, indextext, ft, padding)
        If Not idbitmap Is Nothing Then
            Dim colt As Color
            Dim colb As Color
            colb = buttoncolours(colour, buttonstate, buttonpart.bottom)
            colt = buttoncolours(colour, buttonstate, buttonpart.top)
            Dim g As Graphics
            Dim xpos As Integer = bmtarget.Width - 50 - 13
            Dim ypos As Integer = 13
            g = Graphics.FromImage(bmtarget)
            ' The frame uses the bottom edge colour on the top and left and the top edge colour on
            ' the bottom and right, which makes the picture look sunken.
            g.DrawLine(New Pen(colb), xpos - 1, ypos - 1, xpos + 50, ypos - 1)
            g.DrawLine(New Pen(colb), xpos - 1, ypos - 1, xpos - 1, ypos + 50)
            g.DrawLine(New Pen(colt), xpos - 1, ypos + 50, xpos + 50, ypos + 50)
            g.DrawLine(New Pen(colt), xpos + 50, ypos - 1, xpos + 50, ypos + 50)
            g.DrawImage(idbitmap, xpos, ypos)
            g.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Builds a pixel-sized font from a point-like size. The cell height is the size times
    ''' 0.7384615 times 1.9, cut to a whole number; for example, size 16 gives 22 pixels. The font's
    ''' em size is then scaled so its cell height matches.
    ''' </summary>
    Public Function CreateFont(ByVal family As String, ByVal size As Integer, ByVal weight As LogFontWeight, ByVal quality As LogFontQuality) As Font

        Dim l As New LogFont
        l.Height = Fix((size * 0.7384615384615385) * 1.9)
        l.Width = 0
        l.Escapement = 0
        l.Orientation = l.Escapement
        l.Weight = weight
        l.Italic = 0
        l.Underline = 0
        l.StrikeOut = 0
        l.CharSet = LogFontCharSet.Default
        l.OutPrecision = LogFontPrecision.Default
        l.ClipPrecision = LogFontClipPrecision.Default
        l.Quality = quality
        l.PitchAndFamily = LogFontPitchAndFamily.Default
        l.FaceName = family
        ' A weight of SemiBold or more is drawn bold. Anything lighter is drawn regular.
        Dim style As FontStyle = If(l.Weight >= LogFontWeight.SemiBold, FontStyle.Bold, FontStyle.Regular)
        ' A Font's size is its em height: the cell height less the family's internal leading. The
        ' family comes from a Font, which falls back to another family where the face is missing.
        Dim probe As New Font(l.FaceName, l.Height, style, GraphicsUnit.Pixel)
        ' The probe font exists only to find the family actually used, and it is disposed straight
        ' away.
        Dim ff As FontFamily = probe.FontFamily
        probe.Dispose()
        ' For a family whose ascent plus descent is 1.1 times its em height, a 22-pixel cell gives
        ' a 20-pixel font.
        Return New Font(ff, CSng(l.Height * ff.GetEmHeight(style) / (ff.GetCellAscent(style) + ff.GetCellDescent(style))), style, GraphicsUnit.Pixel)

    End Function

    ''' <summary>
    ''' Sets up the shared password form and shows it. The entered PIN is copied out only when the
    ''' user did not quit, and the form's result is returned.
    ''' </summary>
    Public Function passwordEntry(ByRef entered As String, ByVal title As String, ByVal caption As String, ByVal pinlength As Byte, Optional ByVal showchange As Boolean = False, Optional allowoverride As Boolean = True) As frm_UIPasswordEntry.passwordentryresult

        frm_UIPasswordEntry.enteredpin = ""
        frm_UIPasswordEntry.pinlen = pinlength
        frm_UIPasswordEntry.title = title
        frm_UIPasswordEntry.caption = caption
        frm_UIPasswordEntry.allowrfid = True
        frm_UIPasswordEntry.allowoverride = allowoverride
        frm_UIPasswordEntry.showchange = showchange
        frm_UIPasswordEntry.ShowDialog()
        If frm_UIPasswordEntry.result <> frm_UIPasswordEntry.passwordentryresult.quit Then
            entered = frm_UIPasswordEntry.enteredpin
        End If

        Return frm_UIPasswordEntry.result

    End Function

    ''' <summary>
    ''' Channel-wise average of two colours.
    ''' </summary>
    Private Function averagecolours(ByVal colourA As Color, ByVal colourB As Color) As Color

        Dim r As Integer
        Dim g As Integer
        Dim b As Integer

        r = (CInt(colourA.R) + colourB.R) / 2
        g = (CInt(colourA.G) + colourB.G) / 2
        b = (CInt(colourA.B) + colourB.B) / 2
        If r > 255 Then r = 255
        If g > 255 Then g = 255
        If b > 255 Then b = 255
        Return Color.FromArgb(r, g, b)

    End Function

    ''' <summary>
    ''' Channel-wise sum, clamped to 255.
    ''' </summary>
    Private Function addcolours(ByVal colourA As Color, ByVal colourB As Color) As Color

        Dim r As Integer
        Dim g As Integer
        Dim b As Integer

        r = CInt(colourA.R) + colourB.R
        g = CInt(colourA.G) + colourB.G
        b = CInt(colourA.B) + colourB.B
        If r > 255 Then r = 255
        If g > 255 Then g = 255
        If b > 255 Then b = 255
        Return Color.FromArgb(r, g, b)

    End Function

    ''' <summary>
    ''' Channel-wise difference, clamped to 0.
    ''' </summary>
    Private Function subtractcolours(ByVal colourA As Color, ByVal colourB As Color) As Color

        Dim r As Integer
        Dim g As Integer
        Dim b As Integer

        r = CInt(colourA.R) - colourB.R
        g = CInt(colourA.G) - colourB.G
        b = CInt(colourA.B) - colourB.B
        If r < 0 Then r = 0
        If g < 0 Then g = 0
        If b < 0 Then b = 0
        Return Color.FromArgb(r, g, b)

    End Function

    ' NB: ONE SHOULD BE DARKER BY >20% THAN THE CONTENT COLOUR
    Public Sub drawStringGlow(ByRef g As Graphics, ByVal text As String, ByVal font As Font, ByVal solidbrush As SolidBrush, ByVal x As Integer, ByVal y As Integer, ByVal backgroundcolour As Color, Optional ByVal darkenbackgroundcolour As Boolean = True)

        ' Draws the text four times, offset one pixel left, right, up and down in a dark colour,
        ' then draws it once on top in the content brush. By default the outline colour is the
        ' background less 80 on each channel; for example, (63,191,59) gives (0,111,0).
        Dim glowcolourdarker As Color
        If darkenbackgroundcolour Then
            glowcolourdarker = subtractcolours(backgroundcolour, Color.FromArgb(80, 80, 80))
        Else
            glowcolourdarker = backgroundcolour
        End If
        Dim blackbrush As New SolidBrush(glowcolourdarker)
        g.DrawString(text, font, blackbrush, x - 1, y)
        g.DrawString(text, font, blackbrush, x + 1, y)
        g.DrawString(text, font, blackbrush, x, y - 1)
        g.DrawString(text, font, blackbrush, x, y + 1)
        g.DrawString(text, font, solidbrush, x, y)

    End Sub

    ' NB: ONE SHOULD BE DARKER BY >20% THAN THE CONTENT COLOUR
    Public Sub drawStringGlow(ByRef g As Graphics, ByVal text As String, ByVal font As Font, ByVal solidbrush As SolidBrush, ByVal layoutRectangle As RectangleF, ByVal backgroundcolour As Color)

        ' Same outline as the overload above, always darkened by 80 per channel. The top text is
        ' drawn in the layout rectangle, so it wraps there while the outline copies do not.
        Dim glowcolourdarker As Color
        glowcolourdarker = subtractcolours(backgroundcolour, Color.FromArgb(80, 80, 80))
        Dim blackbrush As New SolidBrush(glowcolourdarker)
        g.DrawString(text, font, blackbrush, layoutRectangle.X - 1, layoutRectangle.Y)
        g.DrawString(text, font, blackbrush, layoutRectangle.X + 1, layoutRectangle.Y)
        g.DrawString(text, font, blackbrush, layoutRectangle.X, layoutRectangle.Y - 1)
        g.DrawString(text, font, blackbrush, layoutRectangle.X, layoutRectangle.Y + 1)
        g.DrawString(text, font, solidbrush, layoutRectangle)

    End Sub

    ''' <summary>
    ''' Checks that methods.selected points at a usable method. With methods off, only the built-in
    ''' method 0 is valid. With normal and span hidden, only positions 2 and up are valid, unless
    ''' fewer than two methods exist.
    ''' </summary>
    Public Function validateselectedmethod() As Boolean

        If methods.usemethods Then
            ' Check setup correctly
            If methods.hidenom Then
                ' Hidden normal and span mean only user methods from position 2 up may be
                ' selected.
                If methods.items.Count >= 2 And methods.selected >= 2 And methods.selected < methods.items.Count Then
                    validateselectedmethod = True
                ElseIf methods.items.Count < 2 Then
                    ' With fewer than two methods, only method 0 is accepted.
                    If methods.selected = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    ' No valid methods selected
                    Return False
                End If
            Else
                ' Without hiding, any position in the list is valid.
                If methods.selected >= 0 And methods.selected < methods.items.Count Then
                    validateselectedmethod = True
                Else
                    ' No selected method
                    Return False
                End If
            End If
        Else
            ' Methods off: method 0 is the only valid choice.
            If methods.selected = 0 Then
                ' No user methods but user is in home sample mode
                Return True
            Else
                ' No user methods and user is in service mode
                Return False
            End If

        End If

    End Function

    ' ADP600 code modifications begin------------------------------------------------------
    Public Function String2Bytes(ByVal str As String) As Byte()
        ' UTF-8 bytes. sendstringtoprinter has already replaced the degree sign before USB text
        ' reaches this call.
        Return (New System.Text.UTF8Encoding).GetBytes(str)
    End Function

    ''' <summary>
    ''' Turns backslash escapes into control characters and degree signs into apostrophes, then
    ''' sends the text to the chosen printer type. The default value &amp;HFF means the configured
    ''' printer is used.
    ''' </summary>
    Public Sub sendstringtoprinter(ByVal indata As String, Optional ByVal printer As Byte = &HFF)

        Dim charc As Integer = 0
        Dim charac As Char
        Dim backslash As Boolean = False
        Dim datatransfered As Integer

        Dim OutString As String = ""
        Dim csvString As String = ""
        Dim newlineReplace As String = ""
        If printer = &HFF Then
            printer = config.record.printer
        End If

        ' A backslash is dropped and changes the next character: "r" gives CR and "n" gives LF,
        ' either case. Any other character is kept as it is, so "\\" gives one backslash and "\t"
        ' gives "t".
        While charc < indata.Length
            charac = indata.Substring(charc, 1)
            If backslash Then
                ' characters iterpreted after the backslash character
                If UCase(charac) = "R" Then
                    charac = Chr(13)
                ElseIf UCase(charac) = "N" Then
                    charac = Chr(10)
                End If
                backslash = False
            Else
                If charac = "\" Then
                    backslash = True
                End If
            End If
            If backslash = False Then
                OutString += charac
            End If
            charc += 1
        End While

        ' Change degree symbol to " ' as there is no compatible degree symbol font available
        OutString = OutString.Replace("°", "'")

        If config.service.usezebraprinter Then

        ElseIf printer = classrecord.printertype.usb Then

            ' USB gets UTF-8 bytes, with the byte count passed separately.
            Dim PrintBufferbytes As Byte() = String2Bytes(OutString)
            datatransfered = USB_Printer_Print(PrintBufferbytes.Length, PrintBufferbytes)

        ElseIf printer = classrecord.printertype.serial Then

            ComPort1.Write(OutString)

        ElseIf printer = classrecord.printertype.network Then

            If NetworkPrinterPort.Client.Connected Then
                If NetworkPrintedStream.CanWrite Then
                    ' Network printers get ASCII bytes, in which any non-ASCII character becomes
                    ' "?".
                    Dim sendbytes1() As Byte = Encoding.ASCII.GetBytes(OutString)
                    NetworkPrintedStream.Write(sendbytes1, 0, sendbytes1.Length)
                End If
            End If

        End If

    End Sub


    ''' <summary>
    ''' Sends byte 12, the ASCII form feed, and only to a USB printer. Other printer types get
    ''' nothing.
    ''' </summary>
    Public Sub sendformfeedtoprinter(ByRef printer As Byte)

        If printer = classrecord.printertype.usb Then
            ' Send a formfeed
            Dim PrintBufferbytes As Byte() = {12}
            Dim datatransfered As Integer = USB_Printer_Print(PrintBufferbytes.Length, PrintBufferbytes)
        End If

    End Sub

    ''' <summary>
    ''' Prints a three-line compact record: time and date, the reading with its scale, and the
    ''' temperature. Each line is sent on its own and the builder is cleared after each.
    ''' </summary>
    Public Sub printoutdatacompact(ByRef sb As StringBuilder, ByVal time As String, ByVal vdate As String, ByVal selectedscale As String, ByVal reading As Single, ByVal numformat As Integer, ByVal temp As Single)

        sb.AppendFormat("Time:  {0} {1}\r\n", time, config.datetime.datestrformat(vdate))
        sendstringtoprinter(sb.ToString, config.record.printer)
        sb.Length = 0
        sb.AppendFormat("Reading: ({0})    {1}\r\n", selectedscale, formatreading(reading, numformat))
        sendstringtoprinter(sb.ToString, config.record.printer)
        sb.Length = 0
        ' "{0,6:...}" right-aligns the temperature in six characters, using the statistics
        ' method's temperature format.
        sb.AppendFormat("Temp:    ('C)  {0,6:" + statresults.method.resoltempstring + "}\r\n\r\n", temp)
        sendstringtoprinter(sb.ToString, config.record.printer)
        sb.Length = 0

    End Sub

    ''' <summary>
    ''' Prints the 24-column header: model and serial, an optional date, a service overdue banner,
    ''' the last zero and span, and the method details, with short ids where names are too long.
    ''' </summary>
    Public Sub print24columnheader(ByVal printdate As Boolean, ByVal result As modpolarimeter.classresult, ByVal printer As Byte)

        Dim curdatestr As String = Now.ToString(config.datetime.currentdateformat())
        Dim sb As New StringBuilder
        ' The model text is printed without its first three characters, after the fixed prefix in
        ' the format string.
        sb.AppendFormat("ADP{0} Serial {1}\r\n", instrument.model.Substring(3), result.serialno)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        If printdate Then
            sb.AppendFormat("Date:   {0}\r\n", curdatestr)
            sendstringtoprinter(sb.ToString, printer)
            sb.Length = 0
        End If
        ' Any service status that contains "overdue", in any case, prints the banner.
        If result.servicestatus.ToLower.Contains("overdue") Then
            sendstringtoprinter("\r\n*** SERVICE OVERDUE ***\r\n\r\n", printer)
        End If

        Dim calibwavelenused As optics.classcalib.classcalibwavelen = newcalib.returncalibwavelen(result.method.wavelength)

        sb.AppendFormat("Last Z: {0}\r\n", result.lastzero)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        sb.AppendFormat("     S: {0}\r\n", result.lastspan)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        ' ------------------------------------------------------------------------------
        '
        ' Method info
        '
        Dim scale As String = result.method.scale
        Dim tc As String = result.method.tc
        ' Scale equation 100 with a multiplier or a range other than 3 is printed as a built-up
        ' expression. For example, id "S" with multiplier 2.0 and range 1 gives "(S+r)x2.0".
        If result.method.scaleequation = 100 And (result.method.multi <> 1.0 Or result.method.range <> 3) Then
            scale = result.method.scaleid
            ' The multiplier counts only when it differs from 1 by more than 0.01.
            If result.method.multi > 1.01 Or result.method.multi < 0.99 Then
                If result.method.range <> 3 Then
                    scale = "(" + scale + "+r)x" + result.method.multi.ToString("0.0")
                Else
                    scale = scale + " x " + result.method.multi.ToString("0.0")
                End If
            ElseIf result.method.range <> 3 Then
                scale = scale + "+r"
            End If
        ElseIf scale.Length > 14 Then
            ' A scale name longer than 14 characters is replaced by its short id so the line fits
            ' 24 columns. The same rule applies to the temperature compensation below.
            scale = result.method.scaleid
        End If
        If tc.Length > 14 Then
            tc = result.method.tcid
        End If
        ' The built-in method prints each setting on its own line. A named method prints its name
        ' and a line of ids.
        If result.method.name = methods.items(0).name Then
            sb.AppendFormat("Scale:    {0}\r\nTC:       {1}\r\nSet 'C:   {2}\r\nWavelen:  {3}\r\n", scale, tc, result.method.settemp.ToString("0.0"), result.method.wavelength.ToString)
        Else
            sb.AppendFormat("Method: {0}\r\n        ({1} {2} {3} {4})\r\n", result.method.name, result.method.scaleid, result.method.tcid, result.method.settemp.ToString("0.0"), result.method.wavelength.ToString)
        End If
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        sendstringtoprinter("\r\n", printer)

    End Sub

    ''' <summary>
    ''' Prints the limit pass or fail line when limits are set, then the batch and operator when
    ''' those GLP settings are on.
    ''' </summary>
    Public Sub print24readaddinfo(ByVal result As modpolarimeter.classresult, ByVal printer As Byte)

        Dim sb As New StringBuilder
        If result.average.limitcount > 0 Then
            If result.average.limlo Or result.average.limhi Then
                sendstringtoprinter("Limits:   Fail\r\n", printer)
            Else
                sendstringtoprinter("Limits:   Pass\r\n", printer)
            End If
        End If

        If config.glp.batch Then
            ' The labels are 10 characters wide, so values under 15 characters share the line
            ' within 24 columns. Longer values go on the next line.
            If result.batch.Length < 15 Then
                sb.AppendFormat("Batch:    {0}\r\n", result.batch)
            Else
                sb.AppendFormat("Batch:\r\n{0}\r\n", result.batch)
            End If
            sendstringtoprinter(sb.ToString, printer)
            sb.Length = 0
        End If

        If config.glp.loguser Then
            If result.user.Length < 15 Then
                sb.AppendFormat("Operator: {0}\r\n", result.user)
            Else
                sb.AppendFormat("Operator:\r\n{0}\r\n", result.user)
            End If
            sendstringtoprinter(sb.ToString, printer)
            sb.Length = 0
        End If

        sendstringtoprinter("\r\n", printer)


    End Sub

    ''' <summary>
    ''' Prints one result in 24 columns: the extra information, the zero or span title, the time,
    ''' lines specific to the scale equation, then the reading and temperature. When there are
    ''' several scans, it also prints each scan and the standard deviations.
    ''' </summary>
    Public Sub print24columndata(ByRef result As modpolarimeter.classresult, ByVal printer As Byte)

        Dim sb As New StringBuilder
        Dim anglestr As String
        anglestr = ""

        print24readaddinfo(result, printer)

        If result.readtype = modpolarimeter.classresult.readtypes.zero Then
            sb.AppendFormat("Zero Measurement\r\n", result.average.time)
        ElseIf result.readtype = modpolarimeter.classresult.readtypes.span Then
            sb.AppendFormat("Span Measurement\r\n", result.average.time)
        End If
        sb.AppendFormat("Time:     {0}\r\n", result.average.time)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        ' Scale equations 102 to 107 each add their own angle, concentration, moisture, tube
        ' length or sugar lines.
        Select Case result.method.scaleequation
            Case 102
                anglestr = formatreading(result.average.misc(0), result.average.numformat)
                sb.AppendFormat("Angle:    {0}\r\n", anglestr)
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                ' "{0,7:0.0000}" right-aligns the value in 7 characters with 4 decimals.
                sb.AppendFormat("Conc.: (g/100cm3){0,7:0.0000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Tube Len: (dm)   {0,6:0.000}\r\n", result.method.tubelength)
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
            Case 107
                anglestr = formatreading(result.average.misc(0), result.average.numformat)
                sb.AppendFormat("Angle:    {0}\r\n", anglestr)
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Conc.: (g/100cm3){0,7:0.0000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Moisture %:      {0,7:0.0000}\r\n", result.eqconsts(4))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Tube Len: (dm)   {0,6:0.000}\r\n", result.method.tubelength)
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
            Case 103
                sb.AppendFormat("Angle:            {0,5:0.00}\r\n", result.average.eqconsts(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Spec. rot:       {0,6:0.00}\r\n", result.eqconsts(2))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Tube Len: (dm)   {0,6:0.000}\r\n", result.method.tubelength)
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
            Case 104
                sb.AppendFormat("'Z:              {0,6:0.000}\r\n", result.average.misc(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Brix:            {0,6:0.00}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("POL:            {0,6:0.000}\r\n", result.average.misc(1))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                ' The sucrose line is printed only when the purity equation setting is 2.
                If result.method.scaleequation() = 104 And config.service.purityequ = 2 Then
                    sb.AppendFormat("Sucrose:        {0,7:0.000}\r\n", result.average.eqconsts(5))
                    sendstringtoprinter(sb.ToString, printer)
                    sb.Length = 0
                End If
            'ADP600 code modifications begin------------------------------------------------------

            Case 105

                sb.AppendFormat("Angle:            {0,5:0.00}\r\n", result.average.misc(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Conc. (g/l):     {0,7:0.000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Tube Len: (dm)   {0,6:0.000}\r\n", result.method.tubelength)
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0


            Case 106

                sb.AppendFormat("Angle:            {0,5:0.00}\r\n", result.average.misc(0))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
                sb.AppendFormat("Conc. (g/l):     {0,7:0.000}\r\n", result.eqconsts(3))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0


            'ADP600 code modifications end------------------------------------------------------
        End Select
        ' ADP600 code modifications begin------------------------------------------------------
        Dim formattedvalue As String = formatreading(result.average.reading, result.average.numformat)
        'ADP600 code modifications end------------------------------------------------------

        sb.AppendFormat("Reading:  {0}\r\n", formattedvalue)
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        ' ADP600 code modifications begin------------------------------------------------------
        sb.AppendFormat("Temp:     {0:" + result.method.resoltempstring + "}'C\r\n", result.average.temp(0))
        ' ADP600 code modifications end------------------------------------------------------
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        ' Source data prints only for more than one scan.
        If result.method.scans > 1 Then
            sendstringtoprinter("\r\nSource Data (" + result.method.scans.ToString + " scans)\r\n", printer)
            Dim sourcecounter As Integer
            For sourcecounter = 0 To result.method.scans - 1
                formattedvalue = formatreading(result.source(sourcecounter).reading, result.source(sourcecounter).numformat)
                ' Each scan line is its time, the reading right-aligned in 10 characters, and the
                ' temperature in 5.
                sb.AppendFormat("{0}{1,10} {2,5}\r\n", result.source(sourcecounter).time, formattedvalue, result.source(sourcecounter).temp(0).ToString(result.method.resoltempstring))
                sendstringtoprinter(sb.ToString, printer)
                sb.Length = 0
            Next
            ' Standard deviations get one more decimal than the values: a "0" is appended to their
            ' format. For example, "0.00" becomes "0.000".
            sb.AppendFormat("Std Dev {0,10} {1,5}\r\n", result.stats(0).stddev.ToString(dformToStringFormat(result.average.numformat) + "0"), result.stats(1).stddev.ToString(result.method.resoltempstring + "0"))
            sendstringtoprinter(sb.ToString, printer)
            sb.Length = 0
        End If

    End Sub

    ''' <summary>
    ''' Prints a titled block of statistics: mean, standard deviation, minimum, maximum and spread,
    ''' each formatted with dform.
    ''' </summary>
    Public Sub printanalysisdata(ByRef printer As Byte, ByRef sb As StringBuilder, ByVal noofresults As Integer, ByVal title As String, ByVal dform As Integer, ByVal mean As Single, ByVal min As Single, ByVal max As Single, ByVal spread As Single, ByVal stddev As Single)

        sb.Length = 0
        ' The title is sent as given, so it carries its own line ends.
        sendstringtoprinter(title, printer)

        sb.AppendFormat("  Mean:     {0}\r\n", formatreading(mean, dform))
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        Dim dispstddev As String
        ' Adding 16 raises the decimal places field of the format code by one, so the standard
        ' deviation shows one more decimal than the other values.
        dispstddev = formatreading(stddev, dform + 16)
        ' A single result has no meaningful spread, so "-" is printed instead.
        If noofresults > 1 Then
            sb.AppendFormat("  Std dev:  {0}\r\n", dispstddev)
        Else
            sb.AppendFormat("  Std dev:  -\r\n", dispstddev)
        End If
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0
        sb.AppendFormat("  Min:      {0}\r\n", formatreading(min, dform))
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sb.AppendFormat("  Max:      {0}\r\n", formatreading(max, dform))
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sb.AppendFormat("  Spread:   {0}\r\n", formatreading(spread, dform))
        sendstringtoprinter(sb.ToString, printer)
        sb.Length = 0

        sendstringtoprinter("\r\n", printer)

    End Sub

    ' ADP600 code modifications end------------------------------------------------------

    Public Function printerthere() As Boolean

        Return True

    End Function

    ''' <summary>
    ''' Returns the MD5 hash of the UTF-8 bytes of input as lowercase hex. The 16 hash bytes always
    ''' give 32 characters.
    ''' </summary>
    Public Function GetMd5Hash(ByVal md5Hash As MD5, ByVal input As String) As String

        ' Convert the input string to a byte array and compute the hash.
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        Dim sBuilder As New StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next i

        ' Return the hexadecimal string.
        Return sBuilder.ToString()

    End Function

    ''' <summary>
    ''' Edits a tab-separated list of strings through list dialogs until the user quits. An add
    ''' entry appears while the list holds fewer than maxnoitems, and any entry can be renamed or
    ''' removed. The list is then written back with tabs between entries.
    ''' </summary>
    Public Sub editStringList(ByVal title As String, ByRef stringlist As String, ByVal maxnoitems As Integer, Optional ByVal note As String = "", Optional ByVal allowcase As Boolean = True, Optional ByVal lowercase As Boolean = False, Optional ByVal maxtextlen As Integer = 16)

        Dim res As DialogResult
        Dim restext As String = ""
        Dim entries As New List(Of String)
        Dim str() As String = stringlist.Split(vbTab)

        alphain.caption = title + ":"
        alphain.allowcase = allowcase
        alphain.note = note
        alphain.maxtextlen = maxtextlen
        ' "none" stands for an empty list.
        If stringlist <> "none" Then
            entries.AddRange(str)
        End If
        Do
            restext = ""
            ' The add entry is first in the list and appears only while there is room for another
            ' item.
            If entries.Count < maxnoitems Then
                restext = lang.values(35) + vbTab
            End If
            For counter1 As Integer = 0 To entries.Count - 1
                restext += entries(counter1) + vbTab
            Next
            restext = restext.TrimEnd(vbTab)
            ' The list is shown again after every change, so it always reflects the entries as
            ' they are now.
            alist.showdialog(title, restext, True, False)

            If alist.action = classalist.actionresult.selected Then
                If alist.items(alist.curpos).ToString = lang.values(35) Then
                    'add new entry
                    alphain.title = lang.values(35)
                    alphain.lcase = lowercase
                    alphain.text = ""
                    res = alphain.showdialog()
                    If res = DialogResult.OK Then
                        entries.Add(alphain.text)
                    End If
                Else
                    'edit existing entry
                    Dim item As Integer
                    Dim refno As Integer
                    ' The chosen entry is found by its text, so with duplicates the first match is
                    ' the one edited or removed.
                    For item = 0 To alist.items.Count - 1
                        If alist.items(alist.curpos).ToString = entries(item).ToString Then
                            refno = item
                            Exit For
                        End If
                    Next
                    ' The second list offers rename or remove.
                    res = alist.showdialog(alist.items(alist.curpos).ToString, lang.names(60) + vbTab + lang.names(61), True, False)
                    If res = DialogResult.OK Then
                        If alist.curpos = 0 Then
                            ' Edit name
                            alphain.title = lang.names(60)
                            alphain.lcase = lowercase
                            alphain.text = entries(refno)
                            res = alphain.showdialog()
                            If res = DialogResult.OK Then
                                entries(refno) = alphain.text
                            End If
                        Else
                            ' Remove
                            entries.RemoveAt(refno)
                        End If
                        ' Resetting the action keeps the loop going after a rename or remove.
                        alist.action = classalist.actionresult.none
                    End If
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit

        ' An empty list is written back as an empty string, not as "none".
        stringlist = ""
        For refno As Integer = 0 To entries.Count - 1
            stringlist += entries(refno) + vbTab
        Next
        stringlist = stringlist.TrimEnd(vbTab)

    End Sub

End Module
