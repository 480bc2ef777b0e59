' Stand-in for Outlook and its object model (Microsoft.Office.Interop.Outlook), a host program that
' cannot be had here. It holds Outlook's state (a mailbox kept in plain files, the open windows) and
' raises the events Outlook raises; the start example drives it as an Outlook user would.
' A mailbox is a folder: user.txt ("Name: ..." and "Address: ..." lines) and one sub-folder per
' Outlook folder, holding one sub-folder per item: mail.txt ("Field: value" lines, a blank line,
' then the body) beside the item's attachments.
Imports System.Globalization
Imports System.IO

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
    End Enum

    Public Enum OlEditorType
        olEditorHTML = 2
        olEditorWord = 4
    End Enum

    ''' <summary>Outlook's interop has the method Quit here, beside the event Quit of Application.</summary>
    Public Interface _Application
        Sub Quit()
    End Interface

    ''' <summary>The method Close of a main window, beside its event Close.</summary>
    Public Interface _Explorer
        Sub Close()
    End Interface

    ''' <summary>The method Close of a mail window, beside its event Close.</summary>
    Public Interface _Inspector
        Sub Close()
    End Interface

    Public Class Application
        Implements _Application

        Private Shared running As Application

        Public Event Startup()
        Public Event Quit()

        Public ReadOnly Property Version As String = "12.0.0.0"
        Public ReadOnly Property Session As [NameSpace]
        Public ReadOnly Property Explorers As Explorers
        Public ReadOnly Property Inspectors As Inspectors
        ' The open windows, the active one last.
        Friend ReadOnly windows As List(Of Window)

        Public Sub New()
            If running Is Nothing Then
                running = Me
                windows = New List(Of Window)
                Session = New [NameSpace](Me)
                Explorers = New Explorers(Me)
                Inspectors = New Inspectors()
            Else
                ' A second Outlook.Application reaches the running Outlook, as on Windows.
                windows = running.windows
                Session = running.Session
                Explorers = running.Explorers
                Inspectors = running.Inspectors
            End If
        End Sub

        Public Function ActiveWindow() As Object
            Return windows.LastOrDefault()
        End Function

        Public Function ActiveExplorer() As Explorer
            Return windows.OfType(Of Explorer)().LastOrDefault()
        End Function

        Public Function ActiveInspector() As Inspector
            Return windows.OfType(Of Inspector)().LastOrDefault()
        End Function

        ''' <summary>
        ''' ItemType is ignored and a mail item always comes back, unlike Outlook, which creates an
        ''' item of the type asked for.
        ''' </summary>
        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            Return New MailItem(Session)
        End Function

        ''' <summary>Raised by the host once its add-ins are loaded.</summary>
        Public Sub RaiseStartup()
            RaiseEvent Startup()
        End Sub

        Private Sub QuitOutlook() Implements _Application.Quit
            RaiseEvent Quit()
        End Sub
    End Class

    Public Class [NameSpace]
        Friend ReadOnly Application As Application
        Private root As String

        Public ReadOnly Property Folders As New List(Of MAPIFolder)
        Public ReadOnly Property CurrentUser As Recipient

        ''' <summary>
        ''' This stub gives back the NameSpace itself, whereas Outlook's MAPIOBJECT is the
        ''' underlying MAPI session object, so code that passes it on to MAPI gets no real session
        ''' here.
        ''' </summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return Me
            End Get
        End Property

        Friend Sub New(ByVal app As Application)
            Application = app
        End Sub

        ''' <summary>Opens the mailbox kept in the folder Profile.</summary>
        Public Sub Logon(ByVal Profile As String)
            root = Profile
            Dim user As Dictionary(Of String, String) = ReadFields(File.ReadAllLines(Path.Combine(root, "user.txt")), 0)
            _CurrentUser = New Recipient(user("Name"), user("Address"), OlMailRecipientType.olOriginator)
            For Each dir As String In Directory.GetDirectories(root).OrderBy(Function(d) d, StringComparer.Ordinal)
                Dim folder As New MAPIFolder(Path.GetFileName(dir))
                For Each itemDir As String In Directory.GetDirectories(dir).OrderBy(Function(d) d, StringComparer.Ordinal)
                    folder.Items.list.Add(MailItem.Load(Me, itemDir))
                Next
                Folders.Add(folder)
            Next
        End Sub

        ''' <summary>Keeps a mail in the folder of that name, on disk, with its attachments.</summary>
        Friend Sub AddItem(ByVal folderName As String, ByVal mail As MailItem)
            Dim folder As MAPIFolder = Folders.Find(Function(f) f.Name = folderName)
            If folder Is Nothing Then
                folder = New MAPIFolder(folderName)
                Folders.Add(folder)
            End If
            Directory.CreateDirectory(Path.Combine(root, folderName))
            mail.Folder = Path.Combine(root, folderName, (Directory.GetDirectories(Path.Combine(root, folderName)).Length + 1).ToString())
            Directory.CreateDirectory(mail.Folder)
            For Each att As Attachment In mail.Attachments
                att.SaveAsFile(Path.Combine(mail.Folder, att.FileName))
            Next
            mail.Save()
            folder.Items.Add(mail)
        End Sub

        ''' <summary>The "Field: value" lines from the line start up to the first blank line.</summary>
        Friend Shared Function ReadFields(ByVal lines As String(), ByVal start As Integer) As Dictionary(Of String, String)
            Dim fields As New Dictionary(Of String, String)
            For i As Integer = start To lines.Length - 1
                If lines(i) = "" Then Exit For
                Dim colon As Integer = lines(i).IndexOf(":")
                Dim name As String = lines(i).Substring(0, colon)
                Dim value As String = lines(i).Substring(colon + 1).Trim()
                If fields.ContainsKey(name) Then fields(name) &= vbCrLf & value Else fields(name) = value
            Next
            Return fields
        End Function
    End Class

    Public Class MAPIFolder
        Public ReadOnly Name As String
        Public ReadOnly Items As New Items

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Items
        Inherits HostList(Of Object)

        Public Event ItemAdd(ByVal Item As Object)

        Friend Sub Add(ByVal item As Object)
            list.Add(item)
            RaiseEvent ItemAdd(item)
        End Sub
    End Class

    Public Class Selection
        Inherits HostList(Of Object)
    End Class

    Public Class Recipients
        Inherits HostList(Of Recipient)
    End Class

    Public Class Recipient
        Public ReadOnly Name As String
        Public ReadOnly Address As String
        Public ReadOnly Type As Integer
        Public ReadOnly AddressEntry As AddressEntry

        Friend Sub New(ByVal name As String, ByVal address As String, ByVal type As Integer)
            Me.Name = name
            Me.Address = address
            Me.Type = type
            AddressEntry = New AddressEntry(address)
        End Sub
    End Class

    Public Class AddressEntry
        Public ReadOnly Address As String

        Friend Sub New(ByVal address As String)
            Me.Address = address
        End Sub
    End Class

    Public Class Attachments
        Inherits HostList(Of Attachment)

        Public Function Add(ByVal Source As Object) As Attachment
            Dim att As New Attachment(CStr(Source))
            list.Add(att)
            Return att
        End Function
    End Class

    Public Class Attachment
        Private ReadOnly source As String
        Public ReadOnly FileName As String

        Friend Sub New(ByVal source As String)
            Me.source = source
            ' Outlook names an attachment after what follows the last "\" of its path.
            FileName = source.Substring(source.LastIndexOfAny({"\"c, "/"c}) + 1)
        End Sub

        Public Sub SaveAsFile(ByVal Path As String)
            File.Copy(source, Path, True)
        End Sub
    End Class

    Public Class MailItem
        Public ReadOnly Session As [NameSpace]
        Public MessageClass As String = "IPM.Note"
        Public EntryID As String = Guid.NewGuid().ToString("N").ToUpper()
        Public Subject As String = ""
        Public Body As String = ""
        Public HTMLBody As String = ""
        Public [To] As String = ""
        Public SenderName As String = ""
        Public SenderEmailAddress As String = ""
        Public ReceivedTime As Date
        Public Sent As Boolean
        Public ReadOnly Attachments As New Attachments
        Public ReadOnly Recipients As New Recipients
        ' The item's folder on disk; Nothing until it is saved.
        Friend Folder As String
        ' The internet headers, one per line, which Redemption reads.
        Friend InternetHeaders As String = ""
        Private inspector As Inspector

        Friend Sub New(ByVal session As [NameSpace])
            Me.Session = session
        End Sub

        Friend Shared Function Load(ByVal session As [NameSpace], ByVal dir As String) As MailItem
            ' Every loaded item is marked Sent, even one kept in a drafts folder, whereas
            ' Outlook's Sent is False for a mail that was never sent.
            Dim mail As New MailItem(session) With {.Folder = dir, .Sent = True}
            Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "mail.txt"))
            Dim fields As Dictionary(Of String, String) = [NameSpace].ReadFields(lines, 0)
            For Each field As KeyValuePair(Of String, String) In fields
                Select Case field.Key
                    Case "ReceivedTime"
                        mail.ReceivedTime = Date.Parse(field.Value, CultureInfo.InvariantCulture)
                    Case "Header"
                        mail.InternetHeaders = field.Value & vbCrLf
                    Case "Cc"
                        mail.AddRecipients(field.Value, OlMailRecipientType.olCC)
                    Case Else
                        GetType(MailItem).GetField(field.Key).SetValue(mail, field.Value)
                End Select
            Next
            mail.AddRecipients(mail.To, OlMailRecipientType.olTo)
            Dim text As String = String.Join(vbCrLf, lines.Skip(Array.IndexOf(lines, "") + 1))
            If Array.IndexOf(lines, "") < 0 Then text = ""
            If text.StartsWith("<") Then mail.HTMLBody = text Else mail.Body = text
            For Each file As String In Directory.GetFiles(dir).OrderBy(Function(f) f, StringComparer.Ordinal)
                If Path.GetFileName(file) <> "mail.txt" Then mail.Attachments.Add(file)
            Next
            Return mail
        End Function

        Private Sub AddRecipients(ByVal addresses As String, ByVal type As OlMailRecipientType)
            For Each address As String In addresses.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Name and address both hold the raw address here, whereas Outlook resolves a
                ' recipient to its display name.
                Recipients.list.Add(New Recipient(address.Trim(), address.Trim(), type))
            Next
        End Sub

        ''' <summary>Writes the item to its folder on disk.</summary>
        Public Sub Save()
            ' Only these five fields and the body are written, so SenderName, SenderEmailAddress,
            ' Cc and the header lines read by Load are gone after a reload. An item never given a
            ' folder makes Path.Combine throw, where Outlook's Save would keep a new item in
            ' Drafts.
            File.WriteAllText(Path.Combine(Folder, "mail.txt"), "MessageClass: " & MessageClass & vbCrLf & "EntryID: " & EntryID & vbCrLf &
                "Subject: " & Subject & vbCrLf & "To: " & [To] & vbCrLf & "ReceivedTime: " & ReceivedTime.ToString("s") & vbCrLf & vbCrLf &
                If(HTMLBody <> "", HTMLBody, Body))
        End Sub

        ''' <summary>Sends the mail: it is kept in Sent Items.</summary>
        Public Sub Send()
            Sent = True
            ReceivedTime = Now
            ' In this stub the mail is only filed under Sent Items and reaches no recipient,
            ' unlike Outlook's Send, which hands it to the transport for delivery.
            Session.AddItem("Sent Items", Me)
        End Sub

        Public Function GetInspector() As Inspector
            If inspector Is Nothing Then inspector = New Inspector(Session.Application, Me)
            Return inspector
        End Function

        ''' <summary>Opens the item in a mail window (NewInspector), which becomes the active one.</summary>
        Public Sub Display()
            If Not Session.Application.Inspectors.list.Contains(GetInspector()) Then Session.Application.Inspectors.Add(Me)
            inspector.Display()
        End Sub

        Friend Sub Closed()
            inspector = Nothing
        End Sub
    End Class

    Public Class Explorers
        Inherits HostList(Of Explorer)

        Private ReadOnly app As Application

        Public Event NewExplorer(ByVal Explorer As Explorer)

        Friend Sub New(ByVal app As Application)
            Me.app = app
        End Sub

        ''' <summary>Opens a new main window on the folder (NewExplorer); Display then activates it.</summary>
        Public Function Add(ByVal Folder As Object) As Explorer
            Dim explorer As New Explorer(app, Folder)
            list.Add(explorer)
            RaiseEvent NewExplorer(explorer)
            Return explorer
        End Function
    End Class

    Public Class Inspectors
        Inherits HostList(Of Inspector)

        Public Event NewInspector(ByVal Inspector As Inspector)

        Public Function Add(ByVal Item As Object) As Inspector
            Dim inspector As Inspector = Item.GetInspector()
            list.Add(inspector)
            RaiseEvent NewInspector(inspector)
            Return inspector
        End Function
    End Class

    ''' <summary>What Outlook's two kinds of window share: the bars, the session, and the events
    ''' Activate and Close.</summary>
    Public MustInherit Class Window
        Public ReadOnly Application As Application
        Public ReadOnly CommandBars As New Microsoft.Office.Core.CommandBars

        Public Event Activate()
        Public Event Close()

        Protected Sub New(ByVal app As Application)
            Application = app
        End Sub

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return Application.Session
            End Get
        End Property

        ''' <summary>Shows the window on top of the others and raises Activate.</summary>
        Public Sub Display()
            Application.windows.Remove(Me)
            Application.windows.Add(Me)
            RaiseEvent Activate()
        End Sub

        ''' <summary>The user closes the window: Close is raised, and the window below is activated.</summary>
        Protected Sub CloseWindow()
            Application.windows.Remove(Me)
            RaiseEvent Close()
            If Application.windows.Count > 0 Then Application.windows.Last().Display()
        End Sub
    End Class

    Public Class Explorer
        Inherits Window
        Implements _Explorer

        Private folder As MAPIFolder

        Public Event FolderSwitch()
        Public Event SelectionChange()

        Public ReadOnly Property Selection As New Selection

        Friend Sub New(ByVal app As Application, ByVal folder As MAPIFolder)
            MyBase.New(app)
            Me.folder = folder
        End Sub

        Public Property CurrentFolder As MAPIFolder
            Get
                Return folder
            End Get
            Set(ByVal value As MAPIFolder)
                folder = value
                Selection.list.Clear()
                RaiseEvent FolderSwitch()
            End Set
        End Property

        Public Sub AddToSelection(ByVal Item As Object)
            Selection.list.Add(Item)
            RaiseEvent SelectionChange()
        End Sub

        Public Sub ClearSelection()
            Selection.list.Clear()
            RaiseEvent SelectionChange()
        End Sub

        Private Sub CloseExplorer() Implements _Explorer.Close
            Application.Explorers.list.Remove(Me)
            CloseWindow()
        End Sub
    End Class

    Public Class Inspector
        Inherits Window
        Implements _Inspector

        Public ReadOnly CurrentItem As Object
        ''' <summary>
        ''' Always olEditorHTML here, whereas Outlook's EditorType reports the editor the window
        ''' really uses, which can also be plain text, RTF or Word.
        ''' </summary>
        Public ReadOnly EditorType As OlEditorType = OlEditorType.olEditorHTML

        Friend Sub New(ByVal app As Application, ByVal item As Object)
            MyBase.New(app)
            CurrentItem = item
        End Sub

        Private Sub CloseInspector() Implements _Inspector.Close
            Application.Inspectors.list.Remove(Me)
            CType(CurrentItem, MailItem).Closed()
            CloseWindow()
        End Sub
    End Class
End Namespace
