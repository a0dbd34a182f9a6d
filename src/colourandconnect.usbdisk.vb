Imports System.IO

Partial Public Module colourandconnect
    ''' <summary>
    ''' The USB memory stick. On this machine a folder stands in for it: the environment variable
    ''' ADP600_USBDISK names it (default /media/usbdisk), and the stick counts as plugged in while
    ''' the folder exists. Layout: [disk]\[serialno]\Backups\[name]\ holds a copy of the Databases
    ''' folder.
    ''' </summary>
    Public Class usbdisk
        Private Shared Function localpath(ByVal p As String) As String
            If Path.DirectorySeparatorChar = "/"c Then p = p.Replace("\", "/")
            Return p
        End Function

        Private Shared Function root() As String
            Dim r As String = Environment.GetEnvironmentVariable("ADP600_USBDISK")
            If String.IsNullOrEmpty(r) Then r = "/media/usbdisk"
            Return localpath(r).TrimEnd("/"c, "\"c)
        End Function

        ''' <summary>How many USB disks are plugged in (0 or 1 here).</summary>
        Public Shared Function noofusbdisks(ByVal refresh As Boolean) As Integer
            If Directory.Exists(root()) Then Return 1
            Return 0
        End Function

        ''' <summary>The root folder of the one USB disk, without a trailing separator.</summary>
        Public Shared Function singleusbdiskname(ByRef diskroot As String) As Boolean
            If noofusbdisks(True) <> 1 Then Return False
            diskroot = root()
            Return True
        End Function

        ''' <summary>The instrument folders (named by serial number) on the disk that hold backups.</summary>
        Public Shared Function restoreoptionsinstr() As String()
            If noofusbdisks(True) <> 1 Then Return New String() {}
            Return (From d In New DirectoryInfo(root()).GetDirectories()
                    Where (d.Name.StartsWith("PY") Or d.Name.StartsWith("PX")) AndAlso Directory.Exists(Path.Combine(d.FullName, "Backups"))
                    Order By d.Name Select d.Name).ToArray()
        End Function

        ''' <summary>The backups in an instrument folder, newest first; False when there are none.</summary>
        Public Shared Function restoreoptionsbackup(ByVal instrumentfolder As String, ByRef names() As String) As Boolean
            Dim backups As New DirectoryInfo(Path.Combine(root(), localpath(instrumentfolder), "Backups"))
            If Not backups.Exists Then Return False
            names = (From d In backups.GetDirectories() Order By d.LastWriteTime Descending Select d.Name).ToArray()
            Return names.Length > 0
        End Function

        ''' <summary>
        ''' True when the folder holds a memory copy this instrument can take: the settings and
        ''' instrument databases, and (checkmodel) an instrument of the same model.
        ''' </summary>
        Public Shared Function clonefoldercompatible(ByVal folder As String, ByVal checkmodel As Boolean) As Boolean
            folder = localpath(folder)
            If Not (File.Exists(Path.Combine(folder, "CONFIG.SDF")) AndAlso File.Exists(Path.Combine(folder, "instrument.sdf"))) Then Return False
            If Not checkmodel Then Return True
            Dim conn As System.Data.SqlServerCe.SqlCeConnection = Nothing
            Dim model As String = ""
            If Not sqlcommon.DB_Open(conn, True, Path.Combine(folder, "instrument.sdf"), "") Then Return False
            Dim ok As Boolean = sqlcommon.Get_Text_Generic(conn, Nothing, "", "", "value", "instrument", "lookup='model'", model)
            sqlcommon.DB_Open(conn, False, "", "")
            Return ok AndAlso model = instrument.model
        End Function

        ''' <summary>Copies the database files of folder over those in use (not the language database).</summary>
        Public Shared Function restorefromfolder(ByVal folder As String) As Boolean
            Try
                Dim dest As String = localpath(dbPath)
                For Each f As FileInfo In New DirectoryInfo(localpath(folder)).GetFiles()
                    If f.Name.ToLower <> "language.sdf" Then f.CopyTo(Path.Combine(dest, f.Name), True)
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the database files to [disk]\[serialno]\Backups\[name]\ and records the time as the
        ''' last backup. False when there is not exactly one disk or the copy failed.
        ''' </summary>
        Public Shared Function backupmemory(ByVal name As String) As Boolean
            Dim diskroot As String = ""
            If Not singleusbdiskname(diskroot) Then Return False
            Try
                Dim dest As DirectoryInfo = Directory.CreateDirectory(Path.Combine(diskroot, instrument.serialno, "Backups", name))
                For Each f As FileInfo In New DirectoryInfo(localpath(dbPath)).GetFiles()
                    f.CopyTo(Path.Combine(dest.FullName, f.Name), True)
                Next
            Catch ex As Exception
                Return False
            End Try
            syslog.lastbackup = Now.ToString("dd/MM/yy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            syslog.save_lastbackup()
            Return True
        End Function
    End Class
End Module
