' Stands in for a browser engine for the WinForms WebBrowser under Mono, through Mono's webkit hook:
' with MONO_BROWSER_ENGINE=webkit, Mono.WebBrowser.Manager loads the assembly "mono-webkit" and
' creates Mono.WebKit.WebBrowser as its Mono.WebBrowser.IWebBrowser. This engine fetches a page with
' WebClient and offers it as a document of one element; it draws nothing and runs no script.
Imports System.Collections
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit

    ''' <summary>
    ''' The class Mono's hook creates. VB cannot declare IWebBrowser's CreateNewWindow event (its
    ''' delegate returns a value), so no VB class can implement IWebBrowser; this context-bound class
    ''' instead has a proxy attribute, and creating it gives an Engine proxy that answers as IWebBrowser.
    ''' </summary>
    <EngineProxy>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    Friend Class EngineProxyAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
            Return New Engine().GetTransparentProxy()
        End Function
    End Class

    ''' <summary>
    ''' The engine: answers the IWebBrowser calls made on its proxy, and is its own Navigation.
    ''' </summary>
    Friend Class Engine
        Inherits RealProxy
        Implements INavigation

        Private started As LoadStartedEventHandler
        Private commited As LoadCommitedEventHandler
        Private finished As LoadFinishedEventHandler
        Private page As Page
        Private closed As Boolean

        Public Sub New()
            MyBase.New(GetType(IWebBrowser))
        End Sub

        ''' <summary>
        ''' Load, Navigation, Document, Shutdown and adding a load handler do what an engine does;
        ''' every other IWebBrowser member does nothing and returns its type's default.
        ''' </summary>
        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
            End If
            Dim c As IMethodCallMessage = msg
            Dim result As Object = Nothing
            Select Case c.MethodName
                Case "Load"
                    ' Mono's WinForms gives DocumentTitle only once Document has been read after a load:
                    ' reading it first in DocumentCompleted lets handlers that read DocumentTitle alone see it.
                    Dim browser As System.Windows.Forms.WebBrowser = System.Windows.Forms.Control.FromHandle(c.GetArg(0))
                    If browser IsNot Nothing Then AddHandler browser.DocumentCompleted, Sub() browser.Document.ToString()
                    result = True
                Case "get_Navigation" : result = Me
                Case "get_Document" : result = page
                Case "Shutdown" : closed = True
                Case "add_LoadStarted" : started = [Delegate].Combine(started, c.GetArg(0))
                Case "add_LoadCommited" : commited = [Delegate].Combine(commited, c.GetArg(0))
                Case "add_LoadFinished" : finished = [Delegate].Combine(finished, c.GetArg(0))
                Case Else
                    Dim type As Type = CType(c.MethodBase, MethodInfo).ReturnType
                    If type.IsValueType AndAlso type IsNot GetType(Void) Then result = Activator.CreateInstance(type)
            End Select
            Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
        End Function

        Public Sub Go(ByVal url As String) Implements INavigation.Go
            Go(url, LoadFlags.None)
        End Sub

        ''' <summary>
        ''' Fetches the page on a worker thread; the load events follow later on the calling (UI)
        ''' thread, through its message loop, never inside Go. A failed fetch gives an empty page.
        ''' </summary>
        Public Sub Go(ByVal url As String, ByVal flags As LoadFlags) Implements INavigation.Go
            Dim context As SynchronizationContext = SynchronizationContext.Current
            ThreadPool.QueueUserWorkItem(
                Sub()
                    Dim html As String = ""
                    Try
                        Using client As New WebClient()
                            client.Encoding = Encoding.UTF8
                            ' WebClient throws on an HTTP error status, so a 404 or 500 answer
                            ' arrives here as empty text, whereas a browser shows the body the
                            ' server sent with that status.
                            html = client.DownloadString(url)
                        End Using
                    Catch
                    End Try
                    context.Post(Sub() Finish(url, html), Nothing)
                End Sub)
        End Sub

        ''' <summary>
        ''' A real engine raises LoadStarted as the fetch begins; here all three events come one
        ''' after another only once the page has been fetched, and Document changes between
        ''' LoadStarted and LoadCommited.
        ''' </summary>
        Private Sub Finish(ByVal url As String, ByVal html As String)
            ' A handler may dispose the browser (Shutdown); nothing is raised after that.
            Dim sender As Object = GetTransparentProxy()
            If closed Then Return
            started?.Invoke(sender, New LoadStartedEventArgs(url, ""))
            page = New Page(url, html)
            If closed Then Return
            commited?.Invoke(sender, New LoadCommitedEventArgs(url))
            If closed Then Return
            finished?.Invoke(sender, New LoadFinishedEventArgs(url))
        End Sub

        ' INavigation members WinForms does not call: empty.
        Public Sub NoAction() Implements INavigation.Home, INavigation.Reload, INavigation.Stop
        End Sub

        Public Sub GoIndex(ByVal index As Integer) Implements INavigation.Go
        End Sub

        Public Sub GoIndex(ByVal index As Integer, ByVal relative As Boolean) Implements INavigation.Go
        End Sub

        Public Sub Reload(ByVal options As ReloadOption) Implements INavigation.Reload
        End Sub

        Public Function Move() As Boolean Implements INavigation.Back, INavigation.Forward
            Return False
        End Function

        ''' <summary>
        ''' Always False, and HistoryCount always 0: unlike an engine, no history of visited pages
        ''' is kept.
        ''' </summary>
        Public ReadOnly Property CanMove As Boolean Implements INavigation.CanGoBack, INavigation.CanGoForward

        Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount
    End Class

    ''' <summary>
    ''' A received page: the document, its one element (whose InnerText is the page's text, with
    ''' tags removed for an HTML page) and the collection (All) that holds that element.
    ''' </summary>
    Friend Class Page
        Implements IDocument, IElement, IElementCollection

        Public Sub New(ByVal url As String, ByVal html As String)
            Me.Url = url
            OuterHTML = html
            Dim options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
            ' The text of the first title element, trimmed, with entities such as &amp; left as
            ' written, where a browser decodes them; a page with no title element gets an empty
            ' title.
            Title = Regex.Match(html, "<title[^>]*>(.*?)</title>", options).Groups(1).Value.Trim()
            ' Only tags are cut, so unlike a browser's text this keeps entities undecoded and
            ' keeps the contents of script and style blocks; a page with no "<html" in it is taken
            ' whole, tags included.
            InnerText = If(Regex.IsMatch(html, "<html", options), Regex.Replace(html, "<[^>]*>", ""), html)
        End Sub

        Public Property Url As String Implements IDocument.Url
        Public Property OuterHTML As String Implements IElement.OuterHTML
        Public Property InnerText As String Implements IElement.InnerText
        Public Property Title As String Implements IDocument.Title

        Public ReadOnly Property DocumentElement As IElement Implements IDocument.DocumentElement
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property All As IElementCollection Implements IElement.All
            Get
                Return Me
            End Get
        End Property

        Public Property Element(ByVal index As Integer) As IElement Implements IElementCollection.Item
            Get
                Return Me
            End Get
            Set(ByVal value As IElement)
            End Set
        End Property

        Public Property Node(ByVal index As Integer) As INode Implements INodeList.Item
            Get
                Return Me
            End Get
            Set(ByVal value As INode)
            End Set
        End Property

        Public Property Item(ByVal index As Integer) As Object Implements IList.Item
            Get
                Return Me
            End Get
            Set(ByVal value As Object)
            End Set
        End Property

        Public ReadOnly Property Count As Integer = 1 Implements ICollection.Count

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New Object() {Me}.GetEnumerator()
        End Function

        Public Function IsSame(ByVal obj As Object) As Boolean Implements INode.Equals, IList.Contains
            Return obj Is Me
        End Function

        Public Overrides Function GetHashCode() As Integer Implements INode.GetHashCode, IDocument.GetHashCode,
                IElement.GetHashCode, INodeList.GetHashCode, IElementCollection.GetHashCode
            Return MyBase.GetHashCode()
        End Function

        ' Members WinForms does not call: empty.
        Public Property NoText As String = "" Implements IDocument.ActiveLinkColor, IDocument.BackColor,
            IDocument.Background, IDocument.Charset, IDocument.Cookie, IDocument.ForeColor, IDocument.LinkColor,
            IDocument.VisitedLinkColor, IDocument.Domain, IElement.InnerHTML, IElement.OuterText, IElement.Style,
            IElement.TagName, INode.LocalName, INode.Value
        Public Property NoNumber As Integer Implements IElement.ClientHeight, IElement.ClientWidth,
            IElement.OffsetHeight, IElement.OffsetLeft, IElement.OffsetTop, IElement.OffsetWidth,
            IElement.ScrollHeight, IElement.ScrollWidth, IElement.ScrollLeft, IElement.ScrollTop, IElement.TabIndex
        Public Property NoFlag As Boolean Implements IElement.Disabled, IList.IsFixedSize, IList.IsReadOnly,
            ICollection.IsSynchronized
        Public ReadOnly Property NoElement As IElement Implements IDocument.Active, IDocument.Body, IElement.OffsetParent
        Public ReadOnly Property NoElements As IElementCollection Implements IDocument.Anchors, IDocument.Applets,
            IDocument.Forms, IDocument.Images, IDocument.Links, IElement.Children
        Public ReadOnly Property NoNode As INode Implements INode.FirstChild, INode.LastChild, INode.Next,
            INode.Parent, INode.Previous
        Public ReadOnly Property NoNodes As INodeList Implements INode.ChildNodes
        Public ReadOnly Property NoOwner As IDocument Implements INode.Owner
        Public ReadOnly Property NoAttributes As IAttributeCollection Implements INode.Attributes
        Public ReadOnly Property NoType As NodeType Implements INode.Type
        Public ReadOnly Property NoPointer As IntPtr Implements INode.AccessibleObject
        Public ReadOnly Property NoDocType As IDocumentType Implements IDocument.DocType
        Public ReadOnly Property NoImplementation As IDOMImplementation Implements IDocument.Implementation
        Public ReadOnly Property NoStylesheets As IStylesheetList Implements IDocument.Stylesheets
        Public ReadOnly Property NoWindow As IWindow Implements IDocument.Window
        Public ReadOnly Property NoStream As Stream Implements IElement.ContentStream
        Public ReadOnly Property NoRoot As Object Implements ICollection.SyncRoot

        Public Event NodeEvent As NodeEventHandler Implements INode.Click, INode.DoubleClick, INode.KeyDown,
            INode.KeyPress, INode.KeyUp, INode.MouseDown, INode.MouseEnter, INode.MouseLeave, INode.MouseMove,
            INode.MouseOver, INode.MouseUp, INode.OnBlur, INode.OnFocus
        Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped

        Public Sub NoAction() Implements IElement.Blur, IElement.Focus, IList.Clear
        End Sub

        Public Sub NoAction(ByVal text As String) Implements IDocument.Write, INode.FireEvent
        End Sub

        Public Sub NoAction(ByVal text As String, ByVal value As String) Implements IElement.SetAttribute
        End Sub

        Public Sub NoAction(ByVal name As String, ByVal handler As [Delegate]) Implements INode.AttachEventHandler,
                INode.DetachEventHandler
        End Sub

        Public Sub NoAction(ByVal name As String, ByVal handler As EventHandler) Implements INode.AttachEventHandler,
                INode.DetachEventHandler
        End Sub

        Public Sub NoAction(ByVal flag As Boolean) Implements IElement.ScrollIntoView
        End Sub

        Public Sub NoAction(ByVal index As Integer) Implements IList.RemoveAt
        End Sub

        Public Sub NoAction(ByVal value As Object) Implements IList.Remove
        End Sub

        Public Sub NoAction(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        End Sub

        Public Sub NoAction(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo
        End Sub

        ''' <summary>
        ''' A real document creates the element, or finds the one with that id; here both always
        ''' give Nothing.
        ''' </summary>
        Public Function NoElementFor(ByVal text As String) As IElement Implements IDocument.CreateElement,
                IDocument.GetElementById
            Return Nothing
        End Function

        Public Function NoElementAt(ByVal x As Integer, ByVal y As Integer) As IElement Implements IDocument.GetElement
            Return Nothing
        End Function

        Public Function NoElementsFor(ByVal text As String) As IElementCollection Implements IDocument.GetElementsByTagName,
                IElement.GetElementsByTagName
            Return Nothing
        End Function

        Public Function NoAttributeFor(ByVal text As String) As IAttribute Implements IDocument.CreateAttribute
            Return Nothing
        End Function

        Public Function NoTextFor(ByVal text As String) As String Implements IDocument.InvokeScript, IElement.GetAttribute
            Return ""
        End Function

        Public Function NoFlagFor(ByVal text As String) As Boolean Implements IElement.HasAttribute
            Return False
        End Function

        Public Function NoNumberFor(ByVal value As Object) As Integer Implements IList.Add, IList.IndexOf
            Return 0
        End Function

        Public Function NoElementFor(ByVal element As IElement) As IElement Implements IElement.AppendChild
            Return Nothing
        End Function

        Public Function NoNodeFor(ByVal node As INode) As INode Implements INode.AppendChild, INode.RemoveChild
            Return Nothing
        End Function

        Public Function NoNodeFor(ByVal node As INode, ByVal other As INode) As INode Implements INode.InsertBefore,
                INode.ReplaceChild
            Return Nothing
        End Function
    End Class

End Namespace
