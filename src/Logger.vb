Imports System.IO

''' <summary>
''' トレースログ出力
''' </summary>
Public Class Logger

    ''' <summary>
    ''' One lock shared by every caller, so lines from concurrent threads are appended one at a
    ''' time.
    ''' </summary>
    Private Shared ReadOnly lockObj As Object = New Object

    ''' <summary>
    ''' 1行のトレースを、プログラムのフォルダの日別ログファイルに追記
    ''' </summary>
    ''' <param name="category">分類</param>
    ''' <param name="format">書式(引数がなければそのまま書き出す)</param>
    ''' <param name="args">書式の引数</param>
    Public Shared Sub WriteTrace(ByVal category As String, ByVal format As String, ByVal ParamArray args As Object())
        ' Plain messages skip String.Format, so braces in them cannot throw.
        Dim text As String = If(args.Length = 0, format, String.Format(format, args))
        ' The date is read on each call, giving one file per day.
        Dim logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, $"AlreLor_{Date.Now:yyyyMMdd}.log")
        SyncLock lockObj
            File.AppendAllText(logPath, $"{Date.Now:yyyy/MM/dd HH:mm:ss.fff} [{category}] {text}{Environment.NewLine}")
        End SyncLock
    End Sub
End Class
