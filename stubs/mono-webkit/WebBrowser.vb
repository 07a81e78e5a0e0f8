' Stand-in for the browser engine behind System.Windows.Forms.WebBrowser under Mono, which has no
' engine on this machine. Mono loads it as the assembly mono-webkit when MONO_BROWSER_ENGINE=webkit.
' Only what WebBrowser, HtmlDocument, HtmlElement and HtmlElementCollection reach for the program's
' calls does work: Navigate fetches the page (https://HOST/PATH from STUB_WEB_BASE/HOST/PATH when
' that is set) and raises the load events that end in DocumentCompleted, later, from the message
' loop, as a browser does; Reload (WebBrowser.Refresh) loads the page shown again; the document
' gives its elements by tag name and attributes; an input's InnerText is its value; a click on a
' submit button submits its form; InnerText is the text with each block element on a line of its
' own. HtmlAgilityPack parses the HTML. Everything else is empty.
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports HtmlAgilityPack

Namespace Mono.WebKit

    ''' <summary>
    ''' The class Mono creates. VB cannot declare IWebBrowser's CreateNewWindow event, whose handler
    ''' returns a value, so a new instance is the transparent proxy of an Engine, which answers
    ''' IWebBrowser's calls by name.
    ''' </summary>
    <EngineProxy>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Friend Class EngineProxyAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return New Engine().GetTransparentProxy()
        End Function
    End Class

    Friend Class Engine
        Inherits RealProxy
        Implements INavigation

        Private ReadOnly handlers As New Dictionary(Of String, [Delegate])
        Private current As Document
        Private currentForm As String

        Friend Sub New()
            MyBase.New(GetType(IWebBrowser))
        End Sub

        ''' <summary>
        ''' The construction answers with this proxy. Navigation and Document are this engine's, Load and Initialized answer True, an event's
        ''' handlers are kept under its name; every other call does nothing.
        ''' </summary>
        Public Overrides Function Invoke(message As IMessage) As IMessage
            If TypeOf message Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(message, GetTransparentProxy())
            End If
            Dim methodCall = DirectCast(message, IMethodCallMessage)
            Dim name = methodCall.MethodName
            Dim result As Object = Nothing
            Dim returnType = DirectCast(methodCall.MethodBase, MethodInfo).ReturnType
            If returnType.IsValueType AndAlso returnType IsNot GetType(Void) Then result = Activator.CreateInstance(returnType)
            Dim handler As [Delegate] = Nothing
            If name = "get_Navigation" Then
                result = Me
            ElseIf name = "get_Document" Then
                result = current
            ElseIf name = "Load" OrElse name = "get_Initialized" Then
                result = True
            ElseIf name.StartsWith("add_") Then
                handlers.TryGetValue(name.Substring(4), handler)
                handlers(name.Substring(4)) = [Delegate].Combine(handler, methodCall.Args(0))
            ElseIf name.StartsWith("remove_") AndAlso handlers.TryGetValue(name.Substring(7), handler) Then
                handlers(name.Substring(7)) = [Delegate].Remove(handler, methodCall.Args(0))
            End If
            Return New ReturnMessage(result, Nothing, 0, methodCall.LogicalCallContext, methodCall)
        End Function

        Private Sub Raise(eventName As String, args As EventArgs)
            Dim handler As [Delegate] = Nothing
            If handlers.TryGetValue(eventName, handler) AndAlso handler IsNot Nothing Then
                handler.DynamicInvoke(GetTransparentProxy(), args)
            End If
        End Sub

        ''' <summary>Fetches the page and raises the load events, from the message loop when there is one.</summary>
        Friend Sub Load(url As String, Optional form As String = Nothing)
            Later(Sub() LoadNow(url, form))
        End Sub

        Private Shared Sub Later(work As Action)
            Dim context = SynchronizationContext.Current
            If context Is Nothing Then
                work()
            Else
                context.Post(Sub(state) work(), Nothing)
            End If
        End Sub

        Private Sub LoadNow(url As String, form As String)
            Raise("LoadStarted", New LoadStartedEventArgs(url, ""))
            Dim html = ""
            Try
                ' WebClient keeps no cookies between loads and reads every page as UTF-8, unlike a
                ' browser, which sends back the cookies a site set and takes the charset from the
                ' response or the page.
                Using client As New WebClient With {.Encoding = Encoding.UTF8}
                    Dim address = StubUrl(url)
                    If form Is Nothing Then
                        html = client.DownloadString(address)
                    Else
                        client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                        html = client.UploadString(address, form)
                    End If
                End Using
            Catch ex As WebException
                Console.Error.WriteLine("mono-webkit: " & url & ": " & ex.Message)
            End Try
            current = New Document(Me, url, html)
            currentForm = form
            Raise("LoadCommited", New LoadCommitedEventArgs(url))
            Raise("LoadFinished", New LoadFinishedEventArgs(url))
        End Sub

        Private Shared Function StubUrl(url As String) As String
            Dim base = Environment.GetEnvironmentVariable("STUB_WEB_BASE")
            Dim scheme = url.IndexOf("://")
            If String.IsNullOrEmpty(base) OrElse scheme < 0 Then Return url
            Return base & "/" & url.Substring(scheme + 3)
        End Function

        Public Sub Go(url As String) Implements INavigation.Go
            Load(url)
        End Sub
        Public Sub Go(url As String, flags As LoadFlags) Implements INavigation.Go
            Load(url)
        End Sub
        ''' <summary>
        ''' Back and Forward always answer False and no history is kept, unlike a browser, which
        ''' moves through the pages it visited.
        ''' </summary>
        Public Function Back() As Boolean Implements INavigation.Back
            Return False
        End Function
        Public Function Forward() As Boolean Implements INavigation.Forward
            Return False
        End Function
        Public Sub Go(index As Integer) Implements INavigation.Go
        End Sub
        Public Sub Go(index As Integer, relative As Boolean) Implements INavigation.Go
        End Sub
        ''' <summary>
        ''' Home and Stop do nothing here, where a browser would load its home page or cancel the
        ''' load in progress.
        ''' </summary>
        Public Sub Home() Implements INavigation.Home
        End Sub
        Public Sub Reload() Implements INavigation.Reload
            Reload(ReloadOption.None)
        End Sub
        ''' <summary>
        ''' Loads the page shown when the reload runs, after the loads already asked for, again with
        ''' the form it was sent with; nothing before the first page.
        ''' </summary>
        Public Sub Reload(opt As ReloadOption) Implements INavigation.Reload
            Later(Sub()
                      If current IsNot Nothing Then LoadNow(current.Url, currentForm)
                  End Sub)
        End Sub
        Public Sub [Stop]() Implements INavigation.Stop
        End Sub
        Public ReadOnly Property CanGoBack As Boolean Implements INavigation.CanGoBack
        Public ReadOnly Property CanGoForward As Boolean Implements INavigation.CanGoForward
        Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount
    End Class

    ''' <summary>A node of the parsed page.</summary>
    Friend Class Node
        Implements INode

        Protected ReadOnly html As HtmlNode
        Protected doc As Document

        Friend Sub New(doc As Document, html As HtmlNode)
            Me.doc = doc
            Me.html = html
        End Sub

        ''' <summary>
        ''' Mono's HtmlElement.InvokeMember asks the element for its Owner and hands that document
        ''' only the method's name, so the element asked last is the one a script acts on.
        ''' </summary>
        Public ReadOnly Property Owner As IDocument Implements INode.Owner
            Get
                doc.Target = Me
                Return doc
            End Get
        End Property

        Public Overrides Function Equals(obj As Object) As Boolean Implements INode.Equals
            Dim other = TryCast(obj, Node)
            Return other IsNot Nothing AndAlso other.html Is html
        End Function
        Public Overrides Function GetHashCode() As Integer Implements INode.GetHashCode
            Return html.GetHashCode()
        End Function

        ''' <summary>
        ''' These tree changes return Nothing and leave the parsed page as it is, unlike a DOM,
        ''' which adds, inserts, removes or replaces the node.
        ''' </summary>
        Public Function AppendChild(child As INode) As INode Implements INode.AppendChild
            Return Nothing
        End Function
        ''' <summary>
        ''' Handlers attached here are dropped and the node events below are never raised, unlike a
        ''' browser, where clicks, keys and focus fire them.
        ''' </summary>
        Public Sub AttachEventHandler(eventName As String, handler As [Delegate]) Implements INode.AttachEventHandler
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As EventHandler) Implements INode.AttachEventHandler
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As [Delegate]) Implements INode.DetachEventHandler
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As EventHandler) Implements INode.DetachEventHandler
        End Sub
        Public Sub FireEvent(eventName As String) Implements INode.FireEvent
        End Sub
        Public Function InsertBefore(newChild As INode, refChild As INode) As INode Implements INode.InsertBefore
            Return Nothing
        End Function
        Public Function RemoveChild(child As INode) As INode Implements INode.RemoveChild
            Return Nothing
        End Function
        Public Function ReplaceChild(newChild As INode, oldChild As INode) As INode Implements INode.ReplaceChild
            Return Nothing
        End Function
        Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
        ''' <summary>
        ''' Attributes, ChildNodes, Parent, Value and the other node links stay empty here, where a
        ''' DOM gives the node's contents and its place in the tree.
        ''' </summary>
        Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
        Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
        Public ReadOnly Property FirstChild As INode Implements INode.FirstChild
        Public ReadOnly Property LastChild As INode Implements INode.LastChild
        Public ReadOnly Property LocalName As String Implements INode.LocalName
        Public ReadOnly Property [Next] As INode Implements INode.Next
        Public ReadOnly Property Parent As INode Implements INode.Parent
        Public ReadOnly Property Previous As INode Implements INode.Previous
        Public ReadOnly Property Type As NodeType Implements INode.Type
        Public Property Value As String Implements INode.Value
        Public Event Click As NodeEventHandler Implements INode.Click
        Public Event DoubleClick As NodeEventHandler Implements INode.DoubleClick
        Public Event KeyDown As NodeEventHandler Implements INode.KeyDown
        Public Event KeyPress As NodeEventHandler Implements INode.KeyPress
        Public Event KeyUp As NodeEventHandler Implements INode.KeyUp
        Public Event MouseDown As NodeEventHandler Implements INode.MouseDown
        Public Event MouseEnter As NodeEventHandler Implements INode.MouseEnter
        Public Event MouseLeave As NodeEventHandler Implements INode.MouseLeave
        Public Event MouseMove As NodeEventHandler Implements INode.MouseMove
        Public Event MouseOver As NodeEventHandler Implements INode.MouseOver
        Public Event MouseUp As NodeEventHandler Implements INode.MouseUp
        Public Event OnBlur As NodeEventHandler Implements INode.OnBlur
        Public Event OnFocus As NodeEventHandler Implements INode.OnFocus
    End Class

    Friend Class Element
        Inherits Node
        Implements IElement

        Private Shared ReadOnly BlockTags As New HashSet(Of String)(
            {"address", "blockquote", "br", "dd", "div", "dl", "dt", "form", "h1", "h2", "h3", "h4", "h5",
             "h6", "hr", "li", "ol", "p", "pre", "table", "td", "th", "tr", "ul"})

        Friend Sub New(doc As Document, html As HtmlNode)
            MyBase.New(doc, html)
        End Sub

        Public Overrides Function GetHashCode() As Integer Implements IElement.GetHashCode
            Return MyBase.GetHashCode()
        End Function

        ''' <summary>href comes back absolute, as the browser resolves it against the page.</summary>
        Public Function GetAttribute(name As String) As String Implements IElement.GetAttribute
            Dim value = HtmlEntity.DeEntitize(html.GetAttributeValue(name, ""))
            If name.Equals("href", StringComparison.OrdinalIgnoreCase) AndAlso value <> "" Then
                value = New Uri(New Uri(doc.Url), value).ToString()
            End If
            Return value
        End Function
        Public Function HasAttribute(name As String) As Boolean Implements IElement.HasAttribute
            Return html.Attributes.Contains(name)
        End Function
        Public Sub SetAttribute(name As String, value As String) Implements IElement.SetAttribute
            html.SetAttributeValue(name, value)
        End Sub
        Public Function GetElementsByTagName(name As String) As IElementCollection Implements IElement.GetElementsByTagName
            Return doc.Elements(html, name)
        End Function
        Public ReadOnly Property All As IElementCollection Implements IElement.All
            Get
                Return doc.Elements(html, Nothing)
            End Get
        End Property
        Public ReadOnly Property TagName As String Implements IElement.TagName
            Get
                Return html.Name.ToUpperInvariant()
            End Get
        End Property

        ''' <summary>An input's text is its value.</summary>
        Public Property InnerText As String Implements IElement.InnerText
            Get
                If html.Name = "input" Then Return GetAttribute("value")
                Dim text As New StringBuilder
                AppendText(html, text)
                Return String.Join(vbCrLf, text.ToString().Split(ControlChars.Lf).
                                   Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
            End Get
            Set(value As String)
                If html.Name = "input" Then
                    SetAttribute("value", value)
                Else
                    html.RemoveAllChildren()
                    html.AppendChild(html.OwnerDocument.CreateTextNode(HtmlDocument.HtmlEncode(value)))
                End If
            End Set
        End Property

        Private Shared Sub AppendText(node As HtmlNode, text As StringBuilder)
            Select Case node.NodeType
                Case HtmlNodeType.Text
                    text.Append(Regex.Replace(HtmlEntity.DeEntitize(node.InnerText), "\s+", " "))
                Case HtmlNodeType.Element, HtmlNodeType.Document
                    If node.Name = "script" OrElse node.Name = "style" Then Return
                    Dim block = BlockTags.Contains(node.Name)
                    If block Then text.Append(ControlChars.Lf)
                    For Each child In node.ChildNodes
                        AppendText(child, text)
                    Next
                    If block Then text.Append(ControlChars.Lf)
            End Select
        End Sub

        ''' <summary>A submit button submits its form with the form's named fields and its own.</summary>
        Friend Sub Submit()
            Dim kind = html.GetAttributeValue("type", "submit").ToLowerInvariant()
            If Not (html.Name = "input" OrElse html.Name = "button") OrElse kind <> "submit" Then Return
            Dim form = html.Ancestors("form").FirstOrDefault()
            If form Is Nothing Then Return
            ' Every named field goes out with its value attribute, checked or not, and the pressed
            ' button goes out even without a name; a browser sends only checked boxes and radios,
            ' a select's chosen option, and the button only when it has a name.
            Dim fields = form.Descendants().
                Where(Function(n) (n.Name = "input" OrElse n.Name = "select" OrElse n.Name = "textarea") AndAlso
                                  n.GetAttributeValue("name", "") <> "" AndAlso
                                  Not {"submit", "button", "image", "reset"}.Contains(n.GetAttributeValue("type", "").ToLowerInvariant())).
                Concat({html}).
                Select(Function(n) Uri.EscapeDataString(n.GetAttributeValue("name", "")) & "=" &
                                   Uri.EscapeDataString(HtmlEntity.DeEntitize(n.GetAttributeValue("value", ""))))
            Dim query = String.Join("&", fields)
            Dim action = New Uri(New Uri(doc.Url), form.GetAttributeValue("action", doc.Url)).GetLeftPart(UriPartial.Path)
            If form.GetAttributeValue("method", "get").ToLowerInvariant() = "post" Then
                doc.Browser.Load(action, query)
            Else
                doc.Browser.Load(action & "?" & query)
            End If
        End Sub

        Public Overloads Function AppendChild(child As IElement) As IElement Implements IElement.AppendChild
            Return Nothing
        End Function
        Public Sub Blur() Implements IElement.Blur
        End Sub
        Public Sub Focus() Implements IElement.Focus
        End Sub
        Public Sub ScrollIntoView(alignWithTop As Boolean) Implements IElement.ScrollIntoView
        End Sub
        Public ReadOnly Property Children As IElementCollection Implements IElement.Children
        Public ReadOnly Property ClientHeight As Integer Implements IElement.ClientHeight
        Public ReadOnly Property ClientWidth As Integer Implements IElement.ClientWidth
        Public ReadOnly Property ContentStream As IO.Stream Implements IElement.ContentStream
        Public Property Disabled As Boolean Implements IElement.Disabled
        ''' <summary>
        ''' InnerHTML, OuterHTML, Disabled, Style and the other properties here are plain stored
        ''' values that the parsed page never fills, while a browser computes them from the element.
        ''' </summary>
        Public Property InnerHTML As String Implements IElement.InnerHTML
        Public ReadOnly Property OffsetHeight As Integer Implements IElement.OffsetHeight
        Public ReadOnly Property OffsetLeft As Integer Implements IElement.OffsetLeft
        Public ReadOnly Property OffsetParent As IElement Implements IElement.OffsetParent
        Public ReadOnly Property OffsetTop As Integer Implements IElement.OffsetTop
        Public ReadOnly Property OffsetWidth As Integer Implements IElement.OffsetWidth
        Public Property OuterHTML As String Implements IElement.OuterHTML
        Public Property OuterText As String Implements IElement.OuterText
        Public ReadOnly Property ScrollHeight As Integer Implements IElement.ScrollHeight
        Public Property ScrollLeft As Integer Implements IElement.ScrollLeft
        Public Property ScrollTop As Integer Implements IElement.ScrollTop
        Public ReadOnly Property ScrollWidth As Integer Implements IElement.ScrollWidth
        Public Property Style As String Implements IElement.Style
        Public Property TabIndex As Integer Implements IElement.TabIndex
    End Class

    Friend Class Document
        Inherits Node
        Implements IDocument

        Friend ReadOnly Browser As Engine
        Friend Target As Node

        Friend Sub New(browser As Engine, url As String, source As String)
            MyBase.New(Nothing, LoadHtml(source))
            Me.Browser = browser
            doc = Me
            Me.Url = url
        End Sub

        Private Shared Function LoadHtml(source As String) As HtmlNode
            Dim page As New HtmlDocument
            page.LoadHtml(source)
            Return page.DocumentNode
        End Function

        ''' <summary>The elements below root, all of them or those of one tag name.</summary>
        Friend Function Elements(root As HtmlNode, tagName As String) As ElementList
            Dim list As New ElementList
            For Each n In root.Descendants().Where(Function(d) d.NodeType = HtmlNodeType.Element)
                If tagName Is Nothing OrElse n.Name.Equals(tagName, StringComparison.OrdinalIgnoreCase) Then
                    list.Add(New Element(Me, n))
                End If
            Next
            Return list
        End Function

        Public Overrides Function GetHashCode() As Integer Implements IDocument.GetHashCode
            Return MyBase.GetHashCode()
        End Function

        Private Function Find(tagName As String) As Element
            Return Elements(html, tagName).Cast(Of Element).FirstOrDefault()
        End Function

        Public ReadOnly Property Url As String Implements IDocument.Url
        Public ReadOnly Property DocumentElement As IElement Implements IDocument.DocumentElement
            Get
                Return If(Find("html"), New Element(Me, html))
            End Get
        End Property
        Public ReadOnly Property Body As IElement Implements IDocument.Body
            Get
                Return If(Find("body"), DocumentElement)
            End Get
        End Property
        Public Function GetElementsByTagName(name As String) As IElementCollection Implements IDocument.GetElementsByTagName
            Return Elements(html, name)
        End Function

        ''' <summary>Runs "eval ('click()');", the one script the program's calls make, on the element asked last.</summary>
        Public Function InvokeScript(script As String) As String Implements IDocument.InvokeScript
            Dim element = TryCast(Target, Element)
            ' Only a script containing click() does anything, and then only a submit button acts;
            ' a browser runs any script, and a click on other elements follows links or fires
            ' their handlers.
            If element IsNot Nothing AndAlso script.Contains("click()") Then element.Submit()
            Return ""
        End Function

        Public Function CreateAttribute(name As String) As IAttribute Implements IDocument.CreateAttribute
            Return Nothing
        End Function
        ''' <summary>
        ''' CreateElement, GetElement and GetElementById give Nothing, where a DOM creates an
        ''' element or finds one, for example by its id.
        ''' </summary>
        Public Function CreateElement(tagName As String) As IElement Implements IDocument.CreateElement
            Return Nothing
        End Function
        Public Function GetElement(x As Integer, y As Integer) As IElement Implements IDocument.GetElement
            Return Nothing
        End Function
        Public Function GetElementById(id As String) As IElement Implements IDocument.GetElementById
            Return Nothing
        End Function
        ''' <summary>
        ''' Write drops its text, unlike document.write, which adds it to the page.
        ''' </summary>
        Public Sub Write(text As String) Implements IDocument.Write
        End Sub
        Public ReadOnly Property Active As IElement Implements IDocument.Active
        Public Property ActiveLinkColor As String Implements IDocument.ActiveLinkColor
        ''' <summary>
        ''' Anchors, Forms, Images, Links and Title stay empty here, instead of listing the page's
        ''' elements or giving the text of its title.
        ''' </summary>
        Public ReadOnly Property Anchors As IElementCollection Implements IDocument.Anchors
        Public ReadOnly Property Applets As IElementCollection Implements IDocument.Applets
        Public Property BackColor As String Implements IDocument.BackColor
        Public Property Background As String Implements IDocument.Background
        Public Property Charset As String Implements IDocument.Charset
        Public Property Cookie As String Implements IDocument.Cookie
        Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType
        Public ReadOnly Property Domain As String Implements IDocument.Domain
        Public Property ForeColor As String Implements IDocument.ForeColor
        Public ReadOnly Property Forms As IElementCollection Implements IDocument.Forms
        Public ReadOnly Property Images As IElementCollection Implements IDocument.Images
        Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation
        Public Property LinkColor As String Implements IDocument.LinkColor
        Public ReadOnly Property Links As IElementCollection Implements IDocument.Links
        Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets
        Public Property Title As String Implements IDocument.Title
        Public Property VisitedLinkColor As String Implements IDocument.VisitedLinkColor
        Public ReadOnly Property Window As IWindow Implements IDocument.Window
        Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped
    End Class

    Friend Class ElementList
        Inherits ArrayList
        Implements IElementCollection

        Default Public Shadows Property Item(index As Integer) As IElement Implements IElementCollection.Item
            Get
                Return MyBase.Item(index)
            End Get
            Set(value As IElement)
                MyBase.Item(index) = value
            End Set
        End Property
        Private Property NodeItem(index As Integer) As INode Implements INodeList.Item
            Get
                Return MyBase.Item(index)
            End Get
            Set(value As INode)
                MyBase.Item(index) = value
            End Set
        End Property
        Public Overrides Function GetHashCode() As Integer Implements IElementCollection.GetHashCode, INodeList.GetHashCode
            Return MyBase.GetHashCode()
        End Function
    End Class

End Namespace
