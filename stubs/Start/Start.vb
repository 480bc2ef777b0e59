' Start example: does the part of Outlook and of its add-in runtime, which cannot be had here, so
' that the add-in runs. It opens the sample mailbox in the Outlook stand-in, loads ThisAddIn as the
' runtime does, and turns typed commands into the actions of an Outlook user, printing after each
' the active window and its "Zalmenia Inc." bar. Usage: Start.exe <mailbox folder>
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
Imports Outlook = Microsoft.Office.Interop.Outlook

Public Module Start

    Public OutlookApp As Outlook.Application
    Public AddIn As LanteRa.ThisAddIn
    ' Where the commands print what they show.
    Public Output As IO.TextWriter = Console.Out

    ''' <summary>The runtime's services: the host item provider hands out the Outlook Application.</summary>
    Private Class Runtime
        Implements IRuntimeServiceProvider, IHostItemProvider

        Public Function GetService(ByVal serviceType As Type) As Object Implements IRuntimeServiceProvider.GetService
            If serviceType Is GetType(IHostItemProvider) Then Return Me
            Return Nothing
        End Function

        Public Sub GetHostObject(ByVal primaryType As String, ByVal primaryCookie As String, ByRef hostObject As Object) Implements IHostItemProvider.GetHostObject
            hostObject = OutlookApp
        End Sub
    End Class

    <STAThread()>
    Public Sub Main(ByVal args As String())
        Dim ui As New WindowsFormsSynchronizationContext()
        SynchronizationContext.SetSynchronizationContext(ui)
        Load(args(0))
        Show()
        ' Outlook runs a message loop; typed commands reach it as the user's actions do.
        Dim reader As New Thread(Sub()
                                     Dim line As String = Console.ReadLine()
                                     Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
                                         ui.Send(Sub(state) Run(line), Nothing)
                                         line = Console.ReadLine()
                                     Loop
                                     ui.Post(Sub(state) Run("quit"), Nothing)
                                 End Sub)
        reader.IsBackground = True
        reader.Start()
        System.Windows.Forms.Application.Run()
    End Sub

    ''' <summary>Opens the mailbox with one main window, loads the add-in and raises Startup.</summary>
    Public Sub Load(ByVal mailbox As String)
        OutlookApp = New Outlook.Application()
        OutlookApp.Session.Logon(mailbox)
        OutlookApp.Explorers.Add(OutlookApp.Session.Folders(0)).Display()
        AddIn = New LanteRa.ThisAddIn(New Runtime())
        AddIn.Initialize()
        AddIn.FinishInitialization()
        AddIn.InitializeDataBindings()
        OutlookApp.RaiseStartup()
    End Sub

    ''' <summary>Carries out one typed command, then prints the active window and its bar.</summary>
    Public Sub Run(ByVal line As String)
        Dim words As String() = line.Trim().Split(New Char() {" "c}, 2)
        Dim arg As String = If(words.Length > 1, words(1), "")
        Dim explorer As Outlook.Explorer = OutlookApp.ActiveExplorer()
        Try
            Select Case words(0)
                Case "list"
                    For i As Integer = 1 To explorer.CurrentFolder.Items.Count
                        Dim item As Outlook.MailItem = explorer.CurrentFolder.Items.Item(i)
                        Output.WriteLine("  " & i & ". " & item.Subject & " - " & item.SenderName & " [" & item.MessageClass & ", " & item.Attachments.Count & " attachments]")
                    Next
                Case "select"
                    explorer.ClearSelection()
                    explorer.AddToSelection(explorer.CurrentFolder.Items.Item(CInt(arg)))
                Case "folder"
                    explorer.CurrentFolder = OutlookApp.Session.Folders.Find(Function(f) f.Name = arg)
                Case "open"
                    explorer.CurrentFolder.Items.Item(CInt(arg)).Display()
                Case "close"
                    If TypeOf OutlookApp.ActiveWindow() Is Outlook.Inspector Then
                        CType(OutlookApp.ActiveWindow(), Outlook._Inspector).Close()
                    Else
                        CType(explorer, Outlook._Explorer).Close()
                    End If
                Case "window"
                    OutlookApp.Explorers.Add(explorer.CurrentFolder).Display()
                Case "click"
                    Dim control As CommandBarControl = Find(OutlookApp.ActiveWindow().CommandBars("Zalmenia Inc.").Controls, arg)
                    If control Is Nothing Then Output.WriteLine("no entry " & arg) Else control.Execute()
                Case "quit"
                    CType(OutlookApp, Outlook._Application).Quit()
                    AddIn.OnShutdown()
                    System.Windows.Forms.Application.ExitThread()
                    Return
                Case Else
                    Output.WriteLine("commands: list, select N, folder NAME, open N, close (the active window), window, click CAPTION, quit")
            End Select
        Catch ex As Exception
            ' Outlook swallows what a handler throws; here it is shown.
            Output.WriteLine("exception: " & ex.ToString())
        End Try
        Show()
    End Sub

    Private Function Find(ByVal controls As CommandBarControls, ByVal caption As String) As CommandBarControl
        For Each control As CommandBarControl In controls
            If control.Caption = caption Then Return control
            If TypeOf control Is CommandBarPopup Then
                Dim inner As CommandBarControl = Find(CType(control, CommandBarPopup).Controls, caption)
                If inner IsNot Nothing Then Return inner
            End If
        Next
        Return Nothing
    End Function

    Private Sub Show()
        Dim window As Object = OutlookApp.ActiveWindow()
        If TypeOf window Is Outlook.Explorer Then
            Output.WriteLine("Main window " & (OutlookApp.Explorers.Cast(Of Object)().ToList().IndexOf(window) + 1) & " of " & OutlookApp.Explorers.Count & ": " & window.CurrentFolder.Name & ", " & window.Selection.Count & " selected")
        ElseIf window IsNot Nothing Then
            Output.WriteLine("Mail window: " & window.CurrentItem.Subject)
        End If
        Dim bar As CommandBar = Nothing
        If window IsNot Nothing Then bar = window.CommandBars("Zalmenia Inc.")
        If bar Is Nothing Then
            Output.WriteLine("  (no Zalmenia Inc. bar)")
        Else
            Print(bar.Controls, "  ")
        End If
        Output.Write("> ")
    End Sub

    Private Sub Print(ByVal controls As CommandBarControls, ByVal indent As String)
        For Each control As CommandBarControl In controls
            Output.WriteLine(indent & control.Caption & If(control.Enabled, "", " (disabled)"))
            If TypeOf control Is CommandBarPopup Then Print(CType(control, CommandBarPopup).Controls, indent & "    ")
        Next
    End Sub
End Module
