Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Office = Microsoft.Office.Core
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel
Imports Microsoft.VisualStudio.Tools.Applications.Runtime
''' <summary>
''' Add-in entry point for the host. BeginInit is called in Initialize and is matched by EndInit in
''' InitializeDataBindings.
''' </summary>
<StartupObjectAttribute(0), _
 System.Runtime.InteropServices.ComVisible(False), _
 System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn
    Implements IStartup

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private RuntimeCallback As IRuntimeServiceProvider
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private HostItemHost As IHostItemProvider
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private DataHost As ICachedDataProvider

    Friend WithEvents Application As Outlook.Application
    Public myApplicationWrapper As ApplicationWrapper

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Public Sub New(ByVal RuntimeCallback As IRuntimeServiceProvider)
        MyBase.New(CType(RuntimeCallback.GetService(GetType(IHostItemProvider)), IHostItemProvider), RuntimeCallback, "AddIn", Nothing, "ThisAddIn")
        Me.RuntimeCallback = RuntimeCallback
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Public Sub Initialize() Implements IStartup.Initialize
        Me.HostItemHost = CType(Me.RuntimeCallback.GetService(GetType(IHostItemProvider)), IHostItemProvider)
        Me.DataHost = CType(Me.RuntimeCallback.GetService(GetType(ICachedDataProvider)), ICachedDataProvider)
        Dim e As Object = Nothing
        ' The Outlook application object comes back through the ByRef argument e and is cast
        ' afterwards.
        Me.HostItemHost.GetHostObject("Microsoft.Office.Interop.Outlook.Application", "Application", e)
        Me.Application = CType(e, Outlook.Application)
        ' Globals.ThisAddIn accepts only one assignment, so running Initialize a second time would
        ' throw NotSupportedException.
        Globals.ThisAddIn = Me
        System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
        Me.BeginInitialization()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub FinishInitialization() Implements IStartup.FinishInitialization
        Me.OnStartup()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub InitializeDataBindings() Implements IStartup.InitializeDataBindings
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Sub OnShutdown()
        MyBase.OnShutdown()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' With no cached-data provider, this step is skipped. StartCaching, StopCaching, IsCached
        ' and NeedsFill do not check for this and need DataHost to be set.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Private Sub InitializeData()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced), DebuggerNonUserCode()> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Private Sub BeginInitialization()
        Me.BeginInit()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        Me.EndInit()
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never), DebuggerNonUserCode()> _
    Private Sub InitializeControls()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <DebuggerNonUserCode(), EditorBrowsable(EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup
        Try
            ' The working folder is recreated empty at every startup, so files from an earlier
            ' session are not picked up.
            If (Not My.Computer.FileSystem.DirectoryExists(tmpFldr & "\Zalmenia")) Then
                My.Computer.FileSystem.CreateDirectory(tmpFldr & "\Zalmenia")
            Else
                Try
                    My.Computer.FileSystem.DeleteDirectory(tmpFldr & "\Zalmenia", FileIO.DeleteDirectoryOption.DeleteAllContents)
                    My.Computer.FileSystem.CreateDirectory(tmpFldr & "\Zalmenia")
                Catch ex As Exception
                    Addtrace("ERR: Couldn't delete temp folder - " & ex.Message)
                End Try
            End If
            'C:\Documents and Settings\<user>\Application Data\Zalmenia
            If Not My.Computer.FileSystem.DirectoryExists(CUAppDATA & "\Zalmenia") Then
                My.Computer.FileSystem.CreateDirectory(CUAppDATA & "\Zalmenia")
            End If
            'C:\Program Files\Zalmenia\zalmenia_config.xml
            If Not My.Computer.FileSystem.FileExists(CUAppDATA & "\Zalmenia\zalmenia_config.xml") Then
                ' AppPath is joined with no separator, so it must end with a backslash.
                If My.Computer.FileSystem.FileExists(AppPath & "zalmenia_config.xml") Then
                    My.Computer.FileSystem.CopyFile(AppPath & "zalmenia_config.xml", CUAppDATA & "\Zalmenia\zalmenia_config.xml")
                End If
            End If
            Addtrace("Add in started")
            ' This runs last. If any step above throws, the wrapper stays Nothing and the add-in
            ' keeps loading after the warning.
            myApplicationWrapper = New ApplicationWrapper
        Catch ex As Exception
            MessageBox.Show("Zalmenia Add-in faced some problem while startup. Please refer log for more details." & vbCrLf & ex.Message, "Zalmenia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Addtrace("ERR_StartUp: " & ex.Message)
        End Try

    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        Addtrace("Add in Ended")
        If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.SpecialDirectories.Temp & "\Zalmenia") Then
            My.Computer.FileSystem.DeleteDirectory(My.Computer.FileSystem.SpecialDirectories.Temp & "\Zalmenia", FileIO.DeleteDirectoryOption.DeleteAllContents)
        End If
    End Sub

    ''' <summary>
    ''' Returns the logo as an IPictureDisp for the Office UI. If loading or converting fails, it
    ''' shows the error and returns Nothing. The ImageList turns the Icon into an Image for
    ''' ConvertImage.Convert.
    ''' </summary>
    Public Function getImage() As stdole.IPictureDisp
        Dim convertIcon As stdole.IPictureDisp = Nothing

        Try
            Dim res As Icon = My.Resources.zalmenia_logo
            Dim img As ImageList = New ImageList
            img.Images.Add(res)
            convertIcon = ConvertImage.Convert(img.Images.Item(0))
            img.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return convertIcon
    End Function

    ''' <summary>
    ''' Same as getImage, but for the mask resource.
    ''' </summary>
    Public Function getImage1() As stdole.IPictureDisp
        Dim convertIcon As stdole.IPictureDisp = Nothing
        Try
            Dim res As Icon = My.Resources.zalmenia_logo_Mask
            Dim img As ImageList = New ImageList
            img.Images.Add(res)
            convertIcon = ConvertImage.Convert(img.Images.Item(0))
            img.Dispose()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return convertIcon
    End Function

End Class
