Imports System.Configuration
Imports System.Net.Http
Imports System.ServiceModel
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports AlreLor.GH_Service
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Starts the WCF service and the HTTP server as MainWindow does, on the program's App.config, and
''' lets a test play the back office in the work folder.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' The work folder named in the program's App.config, the same folder the service uses for its
    ''' request files.
    ''' </summary>
    Public Shared ReadOnly WorkPath As String = Setting("WorkPath")
    Private Shared ReadOnly Client As New HttpClient
    Public ReadOnly Host As ServiceHost
    Private ReadOnly HttpServer As New Server

    Public Sub New()
        ' Old request or reply files from earlier runs are removed so they cannot be picked up as
        ' answers.
        If Directory.Exists(WorkPath) Then Directory.Delete(WorkPath, True)
        Directory.CreateDirectory(WorkPath)
        Host = New ServiceHost(GetType(AlreLorService))
        Host.Open()
        HttpServer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpServer.Stop()
        Host.Close()
    End Sub

    Private Shared Function Setting(name As String) As String
        Dim section = CType(ConfigurationManager.GetSection("applicationSettings/AlreLor.My.MySettings"), ClientSettingsSection)
        ' A missing section or setting name ends in a NullReferenceException.
        Return section.Settings.Get(name).Value.ValueXml.InnerText
    End Function

    Public Shared Function Post(path As String, json As String) As Task(Of HttpResponseMessage)
        ' The port setting keeps its key spelling StanbyPort. The task is returned unawaited so
        ' the caller can answer the request first.
        Return Client.PostAsync($"http://localhost:{Setting("StanbyPort")}/{path}", New StringContent(json, Encoding.UTF8, "application/json"))
    End Function

    Public Shared Function Body(response As Task(Of HttpResponseMessage)) As JObject
        ' Keeps date strings as the exact text the server wrote, so tests can compare them as
        ' text.
        Dim settings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}
        Return JsonConvert.DeserializeObject(Of JObject)(response.Result.Content.ReadAsStringAsync().Result, settings)
    End Function

    ''' <summary>
    ''' Waits for the request file, consumes it, writes the receipts and the .acc file, then the
    ''' ret###.xml reply. Returns the request.
    ''' </summary>
    Public Shared Function Answer(prefix As String, terminalID As Integer, resultCode As Integer, description As String, data As String, ParamArray receipts As String()) As XElement
        ' "000" gives at least three digits, so terminal 17 waits for gim017.xml.
        Dim requestPath = Path.Combine(WorkPath, $"{prefix}{terminalID:000}.xml")
        ' Waits up to 20 seconds, then throws TimeoutException with the path.
        Dim deadline = Date.Now.AddSeconds(20)
        Do Until File.Exists(requestPath)
            If Date.Now > deadline Then Throw New TimeoutException(requestPath)
            Thread.Sleep(50)
        Loop
        Dim request = XElement.Load(requestPath)
        ' Deleted as the back office consumes it.
        File.Delete(requestPath)
        For i = 1 To receipts.Length
            ' Receipts are numbered from 1, so the first goes to ReceptionReceipt1_017.txt, in
            ' Shift_JIS.
            File.WriteAllText(Path.Combine(WorkPath, $"ReceptionReceipt{i}_{terminalID:000}.txt"), receipts(i - 1), Encoding.GetEncoding("shift_jis"))
        Next
        File.WriteAllText(Path.Combine(WorkPath, $"{prefix}{terminalID:000}.acc"), "")
        Dim temp = Path.Combine(WorkPath, $"ret{terminalID:000}.tmp")
        ' Description and data go in as raw text, so data must be a well-formed fragment and
        ' description must not contain < or &.
        File.WriteAllText(temp, $"<OrderResult><ResultCode>{resultCode}</ResultCode><Description>{description}</Description><Data>{data}</Data></OrderResult>")
        ' Written to .tmp first, so the reply only appears once it is complete. File.Move throws
        ' if ret###.xml already exists, so the previous reply for that terminal must already be
        ' gone.
        File.Move(temp, Path.Combine(WorkPath, $"ret{terminalID:000}.xml"))
        Return request
    End Function
End Class

''' <summary>
''' Ties the name "Program" to one ProgramFixture, created before the first test of the collection
''' and disposed after the last.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
