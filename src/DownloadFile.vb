Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Fetches an update file into the application's startup folder, extracts it with an external
''' archive program found through the registry, then deletes the archive. Download checks
''' connectivity, downloads from the configured address and calls Unzip. If any of those steps
''' throws, it retries once through Download12, which uses a backup address and returns False on
''' failure instead. Unzip hands .rar and .zip names to UnRar. Callers reach one shared instance
''' through GetInstance.
''' </summary>
Public Class DownloadFile

#Region " | Singleton | "


    Private Shared _instance As DownloadFile
    Private Shared ReadOnly [Lock] As Object = New Object()

    Public Shared ReadOnly Property GetInstance() As DownloadFile
        Get
            ' The lock is taken on every read, so two threads cannot both see Nothing and create
            ' separate instances.
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New DownloadFile()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property

    Private Sub New()
    End Sub

#End Region

    Public Function Download(netFileName As String) As Boolean
        Try
            ' With no connection this returns False straight away and the backup address is not
            ' tried, because only an exception reaches Download12.
            If InternetBaglantisiVarmi() Then

                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or
                                                           Net.SecurityProtocolType.Tls11 Or
                                                           Net.SecurityProtocolType.Tls12

                ' When the app setting is absent, AppSettings returns Nothing and the built-in
                ' address is used instead.
                Dim netPath = Path.Combine(If(Configuration.ConfigurationManager.AppSettings("GuncellemeAdresi"), "https://updates.example/Erp12/70"), netFileName)

                ' Arguments: no progress UI, a 15000 ms timeout, and overwrite of any existing
                ' file of the same name.
                My.Computer.Network.DownloadFile(netPath, Path.Combine(System.Windows.Forms.Application.StartupPath, netFileName), "", "", False, 15000, True)
                Unzip(netFileName)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Exceptions from Unzip or UnRar also land here, so a failed extraction triggers a
            ' fresh download from the backup address.
            Return Download12(netFileName)
        End Try
    End Function

    Public Function Download12(netFileName As String) As Boolean
        Try
            If InternetBaglantisiVarmi() Then

                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or
                                                           Net.SecurityProtocolType.Tls11 Or
                                                           Net.SecurityProtocolType.Tls12

                Dim netPath = Path.Combine(If(Configuration.ConfigurationManager.AppSettings("YedekGuncellemeAdresi"), "https://mirror.example/Erp12/70"), netFileName)

                My.Computer.Network.DownloadFile(netPath, Path.Combine(System.Windows.Forms.Application.StartupPath, netFileName), "", "", False, 15000, True)
                Unzip(netFileName)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Unzip(netFileName As String) As Boolean
        ' The check is case-sensitive: "update.ZIP" returns False and is left unextracted.
        If netFileName.EndsWith(".rar") OrElse netFileName.EndsWith(".zip") Then
            UnRar(System.Windows.Forms.Application.StartupPath, Path.Combine(System.Windows.Forms.Application.StartupPath, netFileName))
            Return True
        Else
            Return False
        End If
    End Function


    Private Shared Sub UnRar(ByVal workingDirectory As String, ByVal rarPath As String)
        Dim _RegistryKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("WinRAR\Shell\Open\Command")
        Dim _UnRarFile As String = _RegistryKey.GetValue("").ToString
        ' Drops the first character and the last six, so a 30-character value keeps the 23
        ' characters from index 1. A value shorter than 7 characters makes Substring throw.
        _UnRarFile = _UnRarFile.Substring(1, _UnRarFile.Length - 7)
        _RegistryKey.Close()
        ' Passes the archive path and the target folder, each wrapped in quotes so paths with
        ' spaces stay single arguments.
        Dim _Param As String = " X -o+ """ & rarPath & """  """ & workingDirectory & """"
        Dim _StartInfo As ProcessStartInfo = New ProcessStartInfo
        _StartInfo.UseShellExecute = False
        _StartInfo.FileName = _UnRarFile
        _StartInfo.Arguments = _Param
        _StartInfo.CreateNoWindow = True
        _StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        _StartInfo.WorkingDirectory = workingDirectory & Path.DirectorySeparatorChar
        Dim _Process As Process = New Process()
        _Process.StartInfo = _StartInfo
        _Process.Start()
        ' The call waits for extraction to finish, so the archive is only deleted after the tool
        ' has exited.
        _Process.WaitForExit()
        _Process.Dispose()
        Try
            Dim _RarFile As System.IO.FileInfo = New IO.FileInfo(rarPath)
            _RarFile.Delete()
        Catch _FileNotFoundException As System.IO.FileNotFoundException
            Throw _FileNotFoundException
        End Try
    End Sub


    Function InternetBaglantisiVarmi() As Boolean
        Try
            If My.Computer.Network.IsAvailable Then
                ' Pings the configured host, or the built-in address when the setting is missing.
                ' Failures and exceptions both yield False.
                Return My.Computer.Network.Ping(If(Configuration.ConfigurationManager.AppSettings("PingAdresi"), "8.8.8.8"))
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

End Class
