' Stands in for OpenNETCF.Desktop.Communication (RAPI and ActiveSync to a docked Windows CE / Windows
' Mobile handheld), which is Windows-only. Only the members GardeNix calls are here.
' The handheld's file system is the local folder named by the environment variable RAPI_DEVICE_FOLDER:
' the device path "\HD\a\b.xml" is the file HD/a/b.xml inside that folder. The device counts as docked
' while that folder exists.
Imports System.IO
Imports System.Net

''' <summary>One file found on the device by RAPI.EnumFiles.</summary>
Public Class FileInformation
    Public ReadOnly FileName As String

    Public Sub New(ByVal FileName As String)
        Me.FileName = FileName
    End Sub
End Class

''' <summary>The files RAPI.EnumFiles found.</summary>
Public Class FileList
    Inherits List(Of FileInformation)
End Class

''' <summary>The ActiveSync link to the docked device; its events follow the RAPI connection.</summary>
Public Class ActiveSync
    Public Event Active()
    Public Event Answer()
    Public Event Disconnect()
    Public Event [Error]()
    Public Event Inactive()
    Public Event IPChange(ByVal IP As Integer)
    Public Event Listen()
    Public Event Terminated()

    ''' <summary>The address as ActiveSync hands it over (first octet in the low byte) in dotted form.</summary>
    Public Shared Function IntToDottedIP(ByVal IP As Integer) As String
        Return New IPAddress(CLng(IP) And &HFFFFFFFFL).ToString()
    End Function

    ''' <summary>A device docks: ActiveSync listens, answers, learns its address and goes active.</summary>
    Friend Sub RaiseDocked()
        RaiseEvent Listen()
        RaiseEvent Answer()
        RaiseEvent IPChange(CInt(IPAddress.Loopback.Address))
        RaiseEvent Active()
    End Sub

    Friend Sub RaiseUndocked()
        RaiseEvent Disconnect()
        RaiseEvent Inactive()
    End Sub

    Friend Sub RaiseError()
        RaiseEvent [Error]()
    End Sub
End Class

''' <summary>Remote API calls to the device's file system.</summary>
Public Class RAPI
    Public Const DeviceFolderVariable As String = "RAPI_DEVICE_FOLDER"

    Public Event RAPIConnected()
    Public Event RAPIDisconnected()

    Private ReadOnly mActiveSync As New ActiveSync
    Private mConnected As Boolean

    Public ReadOnly Property ActiveSync As ActiveSync
        Get
            Return mActiveSync
        End Get
    End Property

    Public ReadOnly Property Connected As Boolean
        Get
            Return mConnected
        End Get
    End Property

    ''' <summary>True while a device is docked (its folder exists).</summary>
    Public ReadOnly Property DevicePresent As Boolean
        Get
            Dim folder = Environment.GetEnvironmentVariable(DeviceFolderVariable)
            Return Not String.IsNullOrEmpty(folder) AndAlso Directory.Exists(folder)
        End Get
    End Property

    Public Sub Connect(Optional ByVal WaitForInit As Boolean = True)
        If mConnected Then Return
        If Not DevicePresent Then
            mActiveSync.RaiseError()
            Throw New IOException("No device is connected (" & DeviceFolderVariable & " names no folder).")
        End If
        mConnected = True
        mActiveSync.RaiseDocked()
        RaiseEvent RAPIConnected()
    End Sub

    Public Sub Disconnect()
        If Not mConnected Then Return
        mConnected = False
        RaiseEvent RAPIDisconnected()
        mActiveSync.RaiseUndocked()
    End Sub

    Public Function DeviceFileExists(ByVal RemoteFileName As String) As Boolean
        Return File.Exists(LocalPath(RemoteFileName))
    End Function

    Public Sub CopyFileFromDevice(ByVal LocalFileName As String, ByVal RemoteFileName As String, Optional ByVal Overwrite As Boolean = False)
        File.Copy(LocalPath(RemoteFileName), LocalFileName, Overwrite)
    End Sub

    Public Sub CopyFileToDevice(ByVal LocalFileName As String, ByVal RemoteFileName As String, Optional ByVal Overwrite As Boolean = False)
        File.Copy(LocalFileName, LocalPath(RemoteFileName), Overwrite)
    End Sub

    Public Sub CreateDeviceDirectory(ByVal PathName As String)
        Directory.CreateDirectory(LocalPath(PathName))
    End Sub

    Public Sub DeleteDeviceFile(ByVal FileName As String)
        File.Delete(LocalPath(FileName))
    End Sub

    ''' <summary>Files matching a device pattern such as "\HD\Data\*.xml" ("\HD\Data\" lists all); Nothing when the folder is absent.</summary>
    Public Function EnumFiles(ByVal FileName As String) As FileList
        Dim cut = FileName.LastIndexOf("\"c)
        Dim folder = LocalPath(FileName.Substring(0, cut + 1))
        Dim pattern = FileName.Substring(cut + 1)
        If pattern = "" Then pattern = "*"
        If Not Directory.Exists(folder) Then Return Nothing
        Dim list As New FileList
        For Each f In Directory.GetFiles(folder, pattern)
            list.Add(New FileInformation(Path.GetFileName(f)))
        Next
        Return list
    End Function

    ''' <summary>Maps a device path into the device folder; the device must be connected.</summary>
    Private Function LocalPath(ByVal DevicePath As String) As String
        If Not mConnected Then Throw New InvalidOperationException("RAPI is not connected.")
        Dim result = Environment.GetEnvironmentVariable(DeviceFolderVariable)
        For Each part In DevicePath.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            result = Path.Combine(result, part)
        Next
        Return result
    End Function
End Class
