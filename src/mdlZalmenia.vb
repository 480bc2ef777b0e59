Imports System.Security.Cryptography
Imports System.Xml
Imports Microsoft.Office.Core

''' <summary>
''' The add-in's shared state (account, pop-up settings, folders) and the helpers every window uses.
''' </summary>
Public Module mdlZalmenia

    Public flagFirst As Integer
    Public expCount As Integer
    Public expId As Integer

    'C:\Documents and Settings\<user>\Application Data
    Public CUAppDATA As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    'The add-in's own folder, ending with a backslash.
    Public AppPath As String = IO.Path.GetDirectoryName(GetType(mdlZalmenia).Assembly.Location) & "\"
    Public tmpFldr As String = My.Computer.FileSystem.SpecialDirectories.Temp

    'Account and pop-up settings from csaddin.xml (Options).
    Public strUrl As String
    Public uname As String
    Public pkey As String
    Public cmpcd As String
    Public FrameWidth As String
    Public PHeight As String
    Public PWidth As String

    'From zalmenia_config.xml.
    Public strUrlFromXml As String
    Public sec_soket As String
    Public strComposeZalmeniaName As String

    Public msgId As String
    'Set to 1 when Options changed the account or the profiles, so the bar is rebuilt.
    Public CFD As Integer
    'Set to 1 while cb downloads the configuration.
    Public DownloadXmlFile As Integer
    Public ShouldBeDelete As Boolean
    Public logSent As Boolean
    Public userName As String
    Public paswd As String

    ''' <summary>
    ''' Appends a dated line to the trace file that About sends to support.
    ''' </summary>
    Public Sub Addtrace(ByVal text As String)
        IO.File.AppendAllText(CUAppDATA & "\Zalmenia\ZalmeniaTrace.txt", Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & text & vbCrLf)
    End Sub

    ''' <summary>
    ''' Encrypts text with the key into Base64, which csaddin.xml can hold. Decrypt gives it back.
    ''' </summary>
    Public Function Encrypt(ByVal text As String, ByVal key As String) As String
        Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Using cipher As Aes = CreateCipher(key)
            Return Convert.ToBase64String(cipher.CreateEncryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Public Function Decrypt(ByVal text As String, ByVal key As String) As String
        Dim data As Byte() = Convert.FromBase64String(text)
        Using cipher As Aes = CreateCipher(key)
            Return System.Text.Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
        End Using
    End Function

    Private Function CreateCipher(ByVal key As String) As Aes
        Dim cipher As Aes = Aes.Create()
        Using derived As New Rfc2898DeriveBytes(key, System.Text.Encoding.UTF8.GetBytes("Zalmenia"))
            cipher.Key = derived.GetBytes(32)
            cipher.IV = derived.GetBytes(16)
        End Using
        Return cipher
    End Function

    ''' <summary>
    ''' True while another holder keeps the file open.
    ''' </summary>
    Public Function IsFileOpen(ByVal path As String) As Boolean
        Try
            Using IO.File.Open(path, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
            Return False
        Catch ex As IO.IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The current user's e-mail address, from the Outlook session.
    ''' </summary>
    Public Function getAddress() As String
        Return Globals.ThisAddIn.Application.Session.CurrentUser.Address
    End Function

    ''' <summary>
    ''' The current user's name, from the Outlook session.
    ''' </summary>
    Public Function G_F_GetCurrentUser() As String
        Return Globals.ThisAddIn.Application.Session.CurrentUser.Name
    End Function

    ''' <summary>
    ''' Adds the temporary bar of that name to a window's bars, with a pop-up holding the Options
    ''' and About entries.
    ''' </summary>
    Friend Function AddZalmeniaBar(ByVal bars As CommandBars, ByVal name As String, ByRef popup As CommandBarPopup, ByRef options As CommandBarButton, ByRef about As CommandBarButton) As CommandBar
        Dim bar As CommandBar = bars.Add(name, MsoBarPosition.msoBarTop, False, True)
        popup = bar.Controls.Add(MsoControlType.msoControlPopup, , , , True)
        popup.Caption = "Zalmenia"
        options = popup.Controls.Add(MsoControlType.msoControlButton, , , , True)
        options.Caption = "Options"
        about = popup.Controls.Add(MsoControlType.msoControlButton, , , , True)
        about.Caption = "About"
        Return bar
    End Function

    ''' <summary>
    ''' Adds to the bar's pop-up one entry per profile of zalmenia_config.xml, named after the
    ''' profile (its second attribute).
    ''' </summary>
    Friend Function AddProfileEntries(ByVal popup As CommandBarPopup, ByVal onClick As _CommandBarButtonEvents_ClickEventHandler) As CommandBarButton()
        Dim entries As New List(Of CommandBarButton)
        Dim config As New XmlDocument
        config.Load(CUAppDATA & "\Zalmenia\zalmenia_config.xml")
        For Each profile As XmlNode In config.SelectNodes("//outlookProfiles/profile")
            Dim entry As CommandBarButton = popup.Controls.Add(MsoControlType.msoControlButton, , , , True)
            entry.Caption = profile.Attributes.Item(1).Value
            AddHandler entry.Click, onClick
            entries.Add(entry)
        Next
        Return entries.ToArray()
    End Function

    ''' <summary>
    ''' Adds to the bar one button per &lt;button&gt; of the list, in its order: its label as
    ''' caption, its id and content joined by ":" as tag.
    ''' </summary>
    Friend Function AddActionButtons(ByVal bar As CommandBar, ByVal buttons As XmlNodeList, ByVal onClick As _CommandBarButtonEvents_ClickEventHandler) As CommandBarButton()
        Dim added As New List(Of CommandBarButton)
        If buttons Is Nothing Then Return added.ToArray()
        For Each node As XmlNode In buttons
            If node.Name = "button" Then
                Dim btn As CommandBarButton = bar.Controls.Add(MsoControlType.msoControlButton, , , , True)
                btn.Style = MsoButtonStyle.msoButtonCaption
                btn.Caption = node.Attributes.GetNamedItem("label").Value
                btn.Tag = node.Attributes.GetNamedItem("id").Value & ":" & node.Attributes.GetNamedItem("content").Value
                AddHandler btn.Click, onClick
                added.Add(btn)
            End If
        Next
        Return added.ToArray()
    End Function
End Module
