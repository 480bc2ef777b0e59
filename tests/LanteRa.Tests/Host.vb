Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit.Abstractions
Imports Xunit.Sdk

''' <summary>
''' The add-in loaded once, as the start example loads it, into the Outlook stand-in with a copy of
''' the sample mailbox, beside the Zalmenia server stand-in on a free port with a copy of its data.
''' The start example's commands run on the add-in's UI thread; dialogs they open are answered there.
''' </summary>
Public Class Host
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "lantera")
    Public Shared ReadOnly AppData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Zalmenia")
    Public Shared ReadOnly Temp As String = Path.Combine(Path.GetTempPath(), "Zalmenia")
    Public ReadOnly Port As Integer
    ' The texts of the message boxes answered, in order.
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly server As Process
    Private ui As SynchronizationContext
    Private ReadOnly busy As New List(Of Form)

    Public Sub New()
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(repo, "LanteRa.slnx"))
            repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
        Loop
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        My.Computer.FileSystem.CopyDirectory(Path.Combine(repo, "stubs/Start/mailbox"), Path.Combine(Root, "mailbox"))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(repo, "stubs/Server/data"), Path.Combine(Root, "server"))
        ' A folder left by an earlier session, which start-up must clear.
        Directory.CreateDirectory(Temp)
        File.WriteAllText(Path.Combine(Temp, "stale.txt"), "")
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Port)
        server = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(repo, "stubs/Server/bin/Release/net48/ZalmeniaServer.exe") & """ " & Port & " """ & Path.Combine(Root, "server") & """") With {.UseShellExecute = False})
        WaitFor(Function() Fetch("http://portal.example/") <> "")
        Dim ready As New ManualResetEvent(False)
        Dim thread As New Thread(Sub()
                                     ui = New WindowsFormsSynchronizationContext()
                                     SynchronizationContext.SetSynchronizationContext(ui)
                                     Start.Load(Path.Combine(Root, "mailbox"))
                                     ready.Set()
                                     Application.Run()
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        ready.WaitOne()
    End Sub

    Public Shared Function Fetch(ByVal url As String) As String
        Try
            Using client As New WebClient()
                Return client.DownloadString(url)
            End Using
        Catch ex As WebException
            Return ""
        End Try
    End Function

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(30)
        Do Until condition()
            If Now > until Then Throw New TimeoutException()
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Runs a command of the start example on the UI thread and returns what it printed. Each
    ''' dialog that opens meanwhile is handed to answer until answer returns True; a message box
    ''' that answer leaves is answered with its first button, its text kept in Messages.
    ''' </summary>
    Public Function Run(ByVal command As String, Optional ByVal answer As Func(Of Form, Boolean) = Nothing) As String
        Dim output As New StringWriter()
        OnUi(Sub()
                 Start.Output = output
                 Try
                     Start.Run(command)
                 Finally
                     Start.Output = Console.Out
                 End Try
             End Sub, answer)
        Return output.ToString()
    End Function

    Public Sub OnUi(ByVal work As Action, Optional ByVal answer As Func(Of Form, Boolean) = Nothing)
        Dim failure As Exception = Nothing
        ui.Send(Sub(state)
                    Dim timer As New System.Windows.Forms.Timer With {.Interval = 100}
                    AddHandler timer.Tick, Sub()
                                               Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso Not f.InvokeRequired)
                                               If top Is Nothing OrElse busy.Contains(top) Then Return
                                               busy.Add(top)
                                               ' Answered from the message loop, so that the timer goes on
                                               ' for the dialogs that the answer opens.
                                               top.BeginInvoke(Sub()
                                                                   Try
                                                                       If answer IsNot Nothing AndAlso answer(top) Then
                                                                           answer = Nothing
                                                                       ElseIf top.GetType().Name = "MessageBoxForm" Then
                                                                           Messages.Add(Field(top, "msgbox_text"))
                                                                           CType(Field(top, "buttons"), Button())(0).PerformClick()
                                                                       End If
                                                                   Catch ex As Exception
                                                                       ' What a handler throws fails the test, and its dialog is closed.
                                                                       failure = ex
                                                                       top.Close()
                                                                   Finally
                                                                       busy.Remove(top)
                                                                   End Try
                                                               End Sub)
                                           End Sub
                    timer.Start()
                    Try
                        work()
                    Catch ex As Exception
                        failure = ex
                    Finally
                        timer.Dispose()
                    End Try
                End Sub, Nothing)
        If failure IsNot Nothing Then Throw New Exception("On the UI thread", failure)
    End Sub

    Public Shared Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).GetValue(target)
    End Function

    ''' <summary>Sets the text boxes of a form by name, then presses its button of that name.</summary>
    Public Shared Function Press(ByVal form As Form, ByVal button As String, ParamArray ByVal texts As String()) As Boolean
        For i As Integer = 0 To texts.Length - 1 Step 2
            form.Controls.Find(texts(i), True)(0).Text = texts(i + 1)
        Next
        CType(form.Controls.Find(button, True)(0), Button).PerformClick()
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

''' <summary>
''' Runs the tests in the order they are written: like a user's session, they share one Outlook.
''' </summary>
Public Class WrittenOrder
    Implements ITestCaseOrderer

    Public Function OrderTestCases(Of TTestCase As ITestCase)(ByVal testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(c) c.TestMethod.Method.ToRuntimeMethod().MetadataToken)
    End Function
End Class
