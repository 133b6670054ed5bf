Imports System.ServiceModel
Imports System.Windows.Forms

''' <summary>
''' メイン画面。開くとWCFサービスとHTTPサーバーを起動し、閉じると停止する。
''' </summary>
Public Class MainWindow
    Inherits Form

    Public Const HOST_NAME As String = "AlreLor"

    Private serviceHost As ServiceHost
    Private httpServer As Server

    ''' <summary>
    ''' WinForms needs the single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Application.Run(New MainWindow)
    End Sub

    ''' <summary>
    ''' バージョン情報取得
    ''' </summary>
    Public Shared Function GetVersion() As GH_Service.VersionInfo
        ' The assembly version, shown in the window title.
        Return New GH_Service.VersionInfo With {
            .HostName = HOST_NAME,
            .Version = GetType(MainWindow).Assembly.GetName().Version.ToString()
        }
    End Function

    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = $"{HOST_NAME} {GetVersion().Version}"
        ' No base address is given, so the endpoints for AlreLorService come from App.config.
        ' ProgramFixture opens the host the same way.
        serviceHost = New ServiceHost(GetType(GH_Service.AlreLorService))
        serviceHost.Open()
        httpServer = New Server
        httpServer.Start()
    End Sub

    Private Sub MainWindow_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        httpServer.Stop()
        serviceHost.Close()
    End Sub
End Class
