' Stand-in for the Manzana iPhone library, which needs the phone maker's Windows driver and a phone.
' The phone's file system is the local folder named by IPHONE_ROOT; a device path such as
' "/DCIM/100APPLE", or "" for the root, resolves under it. No variable or no folder is an unplugged
' phone: IsConnected and Exists are False, and the other calls that touch the device throw.
Public Class iPhone

    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim root As String = Environment.GetEnvironmentVariable("IPHONE_ROOT")
            Return root <> "" AndAlso Directory.Exists(root)
        End Get
    End Property

    Public ReadOnly Property DeviceName As String = Environment.GetEnvironmentVariable("IPHONE_NAME")
    Public ReadOnly Property DeviceType As String = Environment.GetEnvironmentVariable("IPHONE_TYPE")
    Public ReadOnly Property DeviceVersion As String = Environment.GetEnvironmentVariable("IPHONE_VERSION")
    Public ReadOnly Property DeviceId As String = Environment.GetEnvironmentVariable("IPHONE_ID")
    Public ReadOnly Property IsJailbreak As Boolean = Environment.GetEnvironmentVariable("IPHONE_JAILBREAK") = "1"

    ''' <summary>The local path of a device path; throws when no phone is connected.</summary>
    Friend Function LocalPath(ByVal devicePath As String) As String
        If Not IsConnected Then
            Throw New IOException("The device is not connected.")
        End If
        Return Path.Combine(Environment.GetEnvironmentVariable("IPHONE_ROOT"), devicePath.TrimStart("/"c))
    End Function

    Public Function GetDirectories(ByVal devicePath As String) As String()
        Return Array.ConvertAll(Directory.GetDirectories(LocalPath(devicePath)), AddressOf Path.GetFileName)
    End Function

    Public Function GetFiles(ByVal devicePath As String) As String()
        Return Array.ConvertAll(Directory.GetFiles(LocalPath(devicePath)), AddressOf Path.GetFileName)
    End Function

    Public Function Exists(ByVal devicePath As String) As Boolean
        If Not IsConnected Then
            Return False
        End If
        Dim local As String = LocalPath(devicePath)
        Return File.Exists(local) OrElse Directory.Exists(local)
    End Function

    Public Sub DeleteFile(ByVal devicePath As String)
        Dim local As String = LocalPath(devicePath)
        If Not File.Exists(local) Then
            Throw New FileNotFoundException("No such file on the device.", devicePath)
        End If
        File.Delete(local)
    End Sub

    Public Sub CreateDirectory(ByVal devicePath As String)
        Directory.CreateDirectory(LocalPath(devicePath))
    End Sub

    Public Function FileSize(ByVal devicePath As String) As ULong
        Return CULng(New FileInfo(LocalPath(devicePath)).Length)
    End Function
End Class

''' <summary>A stream on a file of the phone.</summary>
Public Class iPhoneFile
    Inherits FileStream

    Private Sub New(ByVal localPath As String, ByVal mode As FileMode, ByVal access As FileAccess)
        MyBase.New(localPath, mode, access)
    End Sub

    Public Shared Function OpenRead(ByVal phone As iPhone, ByVal devicePath As String) As iPhoneFile
        Return New iPhoneFile(phone.LocalPath(devicePath), FileMode.Open, FileAccess.Read)
    End Function

    Public Shared Function OpenWrite(ByVal phone As iPhone, ByVal devicePath As String) As iPhoneFile
        Return New iPhoneFile(phone.LocalPath(devicePath), FileMode.Create, FileAccess.Write)
    End Function
End Class

''' <summary>What a connect or disconnect event carries.</summary>
Public Class ConnectEventArgs
    Inherits EventArgs
End Class
