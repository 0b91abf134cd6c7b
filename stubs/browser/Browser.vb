' Stand-in for the web browser engine behind the WebBrowser control, a renderer that can't be
' had here. Mono's WebBrowser loads it when MONO_BROWSER_ENGINE=webkit (assembly mono-webkit,
' class Mono.WebKit.WebBrowser). It draws nothing. Each page is loaded over HTTP from the
' stand-in sites, whose address is the environment variable BROWSER_SITES_URL: the request keeps
' the page's path and query, redirects are followed and cookies kept, and the page keeps the
' address it was navigated to (its scheme and host, with the path and query it ended on). The page
' is parsed with HtmlAgilityPack and given to Mono's HtmlDocument and HtmlElement through the DOM
' interfaces below; members that nothing calls stay empty.
Imports System.Net
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Runtime.Remoting.Proxies
Imports HtmlAgilityPack
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

' Visual Basic can't declare an event whose delegate returns a value, as IWebBrowser's
' CreateNewWindow does, so no Visual Basic class can name IWebBrowser in its Implements. The class
' that Mono creates is therefore a ContextBoundObject whose construction (Engine.Host) gives an
' object of a type made at run time that implements IWebBrowser and INavigation by handing each
' call, with its member's name, to an Engine.
<Engine.Host>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

Public Class Engine

    Private ReadOnly sites As New Uri(Environment.GetEnvironmentVariable("BROWSER_SITES_URL"))
    Private ReadOnly cookies As New CookieContainer
    Private ReadOnly handlers As New Dictionary(Of String, [Delegate])
    Private page As Document
    Private browser As Object
    Private control As Windows.Forms.WebBrowser

    <AttributeUsage(AttributeTargets.Class)>
    Public Class Host
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Dim type = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("mono-webkit-host"), AssemblyBuilderAccess.Run) _
                .DefineDynamicModule("mono-webkit-host").DefineType("Host", TypeAttributes.Public, GetType(MarshalByRefObject), {GetType(IWebBrowser), GetType(INavigation)})
            Dim target = type.DefineField("engine", GetType(Engine), FieldAttributes.Public)
            For Each member As MethodInfo In GetType(IWebBrowser).GetMethods().Concat(GetType(INavigation).GetMethods())
                Dim parameters = member.GetParameters().Select(Function(p) p.ParameterType).ToArray()
                Dim method = type.DefineMethod(member.DeclaringType.Name & "." & member.Name, MethodAttributes.Private Or MethodAttributes.Virtual Or MethodAttributes.Final Or MethodAttributes.HideBySig Or MethodAttributes.NewSlot, member.ReturnType, parameters)
                Dim il = method.GetILGenerator()
                il.Emit(OpCodes.Ldarg_0)
                il.Emit(OpCodes.Ldfld, target)
                il.Emit(OpCodes.Ldstr, member.Name)
                il.Emit(OpCodes.Ldc_I4, parameters.Length)
                il.Emit(OpCodes.Newarr, GetType(Object))
                For i As Integer = 0 To parameters.Length - 1
                    il.Emit(OpCodes.Dup)
                    il.Emit(OpCodes.Ldc_I4, i)
                    il.Emit(OpCodes.Ldarg, i + 1)
                    If parameters(i).IsValueType Then il.Emit(OpCodes.Box, parameters(i))
                    il.Emit(OpCodes.Stelem_Ref)
                Next
                il.Emit(OpCodes.Ldtoken, If(member.ReturnType Is GetType(Void), GetType(Object), member.ReturnType))
                il.Emit(OpCodes.Call, GetType(Type).GetMethod("GetTypeFromHandle"))
                il.Emit(OpCodes.Call, GetType(Engine).GetMethod("Call"))
                If member.ReturnType Is GetType(Void) Then
                    il.Emit(OpCodes.Pop)
                Else
                    il.Emit(If(member.ReturnType.IsValueType, OpCodes.Unbox_Any, OpCodes.Castclass), member.ReturnType)
                End If
                il.Emit(OpCodes.Ret)
                type.DefineMethodOverride(method, member)
            Next
            Dim made As Object = Activator.CreateInstance(type.CreateType())
            made.GetType().GetField("engine").SetValue(made, New Engine With {.browser = made})
            Return CType(made, MarshalByRefObject)
        End Function
    End Class

    ' The members of IWebBrowser and INavigation: events are kept by name; the engine is always
    ' ready; Go loads a page; every other member does nothing and gives its type's default.
    Public Function [Call](name As String, args As Object(), type As Type) As Object
        Dim handler As [Delegate] = Nothing
        handlers.TryGetValue(name.Substring(name.IndexOf("_"c) + 1), handler)
        If name.StartsWith("add_") Then handlers(name.Substring(4)) = [Delegate].Combine(handler, CType(args(0), [Delegate]))
        ' The control that uses the engine subscribes first. Mono's WebBrowser gives its
        ' DocumentTitle only once its Document has been asked for; a browser's document is there
        ' when the page is complete, so the engine asks first.
        If name = "add_LoadFinished" AndAlso control Is Nothing Then
            control = CType(CType(args(0), [Delegate]).Target, Windows.Forms.WebBrowser)
            AddHandler control.DocumentCompleted, Sub() control.Document.ToString()
        End If
        If name.StartsWith("remove_") Then handlers(name.Substring(7)) = [Delegate].Remove(handler, CType(args(0), [Delegate]))
        Select Case name
            Case "get_Initialized", "Load"
                Return True
            Case "get_Document"
                Return page
            Case "get_Navigation"
                Return browser
            Case "Go"
                If TypeOf args(0) Is String Then Navigate(CStr(args(0)), Nothing)
        End Select
        Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
    End Function

    Private Sub Raise(name As String, e As EventArgs)
        Dim handler As [Delegate] = Nothing
        If handlers.TryGetValue(name, handler) AndAlso handler IsNot Nothing Then handler.DynamicInvoke(browser, e)
    End Sub

    ' Loads the page once the caller has returned, on the control's thread, as a browser does: a
    ' body, if given, is posted as a form's fields.
    Friend Sub Navigate(url As String, body As String)
        control.BeginInvoke(New Windows.Forms.MethodInvoker(Sub() LoadPage(url, body)))
    End Sub

    Private Sub LoadPage(url As String, body As String)
        Raise("LoadStarted", New LoadStartedEventArgs(url, ""))
        Dim address As New Uri(url)
        Dim request = CType(WebRequest.Create(New Uri(sites, address.PathAndQuery)), HttpWebRequest)
        request.CookieContainer = cookies
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
            Using stream = request.GetRequestStream()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim response As WebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        Using reader As New IO.StreamReader(response.GetResponseStream(), Text.Encoding.UTF8)
            page = New Document(Me, New Uri(address, response.ResponseUri.PathAndQuery).ToString(), reader.ReadToEnd())
        End Using
        response.Close()
        Raise("LoadCommited", New LoadCommitedEventArgs(page.Url))
        Raise("LoadFinished", New LoadFinishedEventArgs(page.Url))
    End Sub

End Class

' A node of the page: the document or one of its elements.
Public Class Node
    Implements INode

    Friend ReadOnly Html As HtmlNode
    Protected Friend Page As Document

    Friend Sub New(page As Document, html As HtmlNode)
        Me.Page = page
        Me.Html = html
    End Sub
    ''' <summary>
    ''' None of these events is ever raised in this stub, as nothing is drawn and no input reaches
    ''' the page; a browser raises them on clicks, keys, the mouse and focus.
    ''' </summary>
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
    Public Event OnFocus As NodeEventHandler Implements INode.OnFocus
    Public Event OnBlur As NodeEventHandler Implements INode.OnBlur
    ''' <summary>
    ''' These are never set, so each reads as Nothing or zero (no parent, children or attributes),
    ''' unlike a DOM node, whose tree they describe.
    ''' </summary>
    Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
    Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
    Public ReadOnly Property FirstChild As INode Implements INode.FirstChild
    Public ReadOnly Property LastChild As INode Implements INode.LastChild
    Public ReadOnly Property LocalName As String Implements INode.LocalName
    Public ReadOnly Property [Next] As INode Implements INode.Next
    Public ReadOnly Property Owner As IDocument Implements INode.Owner
    Public ReadOnly Property Parent As INode Implements INode.Parent
    Public ReadOnly Property Previous As INode Implements INode.Previous
    Public ReadOnly Property Type As NodeType Implements INode.Type
    Public Property Value As String Implements INode.Value
    Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
    ''' <summary>
    ''' These four leave the page unchanged and return Nothing, whereas a DOM changes the tree and
    ''' returns the node.
    ''' </summary>
    Public Function InsertBefore(newChild As INode, refChild As INode) As INode Implements INode.InsertBefore
        Return Nothing
    End Function
    Public Function ReplaceChild(newChild As INode, oldChild As INode) As INode Implements INode.ReplaceChild
        Return Nothing
    End Function
    Public Function RemoveChild(child As INode) As INode Implements INode.RemoveChild
        Return Nothing
    End Function
    Public Function AppendChild(child As INode) As INode Implements INode.AppendChild
        Return Nothing
    End Function
    ' A click on an input of a form submits the form by its method and action, with each field's
    ' current value (a textarea's too) and the clicked input's own.
    Public Sub FireEvent(eventName As String) Implements INode.FireEvent
        Dim form As HtmlNode = Html.Ancestors("form").FirstOrDefault()
        ' Any other event, or a click outside a form, does nothing and runs no script, unlike a
        ' browser, which dispatches the event to the node's listeners.
        If Not eventName.Equals("onclick", StringComparison.OrdinalIgnoreCase) OrElse form Is Nothing Then Return
        Dim fields As New List(Of String)
        ' Unlike a browser, a select is never sent, and a checkbox or radio button is sent by its
        ' value attribute whether or not it is checked.
        For Each field As HtmlNode In form.Descendants().Where(Function(n) n.Attributes.Contains("name") AndAlso
            (n.Name = "textarea" OrElse n.Name = "input" AndAlso (n Is Html OrElse Not {"submit", "button"}.Contains(n.GetAttributeValue("type", "text")))))
            Dim value As String = If(field.Name = "textarea" AndAlso Not field.Attributes.Contains("value"), HtmlEntity.DeEntitize(field.InnerText), field.GetAttributeValue("value", ""))
            fields.Add(WebUtility.UrlEncode(field.GetAttributeValue("name", "")) & "=" & WebUtility.UrlEncode(value))
        Next
        Dim action As String = New Uri(New Uri(Page.Url), HtmlEntity.DeEntitize(form.GetAttributeValue("action", ""))).ToString()
        If form.GetAttributeValue("method", "get").Equals("post", StringComparison.OrdinalIgnoreCase) Then
            Page.Browser.Navigate(action, String.Join("&", fields))
        Else
            Page.Browser.Navigate(action.Split("?"c)(0) & "?" & String.Join("&", fields), Nothing)
        End If
    End Sub
    Public Function INode_GetHashCode() As Integer Implements INode.GetHashCode
        Return Html.GetHashCode()
    End Function
    Public Function INode_Equals(obj As Object) As Boolean Implements INode.Equals
        Return TypeOf obj Is Node AndAlso CType(obj, Node).Html Is Html
    End Function
    ''' <summary>
    ''' These overloads ignore the handler, so it is never called, unlike a DOM, which calls it when
    ''' the event fires.
    ''' </summary>
    Public Sub INode_AttachEventHandler(eventName As String, handler As System.EventHandler) Implements INode.AttachEventHandler
    End Sub
    Public Sub INode_DetachEventHandler(eventName As String, handler As System.EventHandler) Implements INode.DetachEventHandler
    End Sub
    Public Sub INode_AttachEventHandler(eventName As String, handler As System.Delegate) Implements INode.AttachEventHandler
    End Sub
    Public Sub INode_DetachEventHandler(eventName As String, handler As System.Delegate) Implements INode.DetachEventHandler
    End Sub
End Class

Public Class Document
    Inherits Node
    Implements IDocument

    Friend ReadOnly Browser As Engine

    Friend Sub New(browser As Engine, url As String, source As String)
        MyBase.New(Nothing, Parse(source))
        Page = Me
        Me.Browser = browser
        Me.Url = url
    End Sub
    ''' <summary>
    ''' LoadStopped is never raised, and the properties down to Cookie stay Nothing, Body included,
    ''' though a DOM gives the body element.
    ''' </summary>
    Public Event LoadStopped As System.EventHandler Implements IDocument.LoadStopped
    Public ReadOnly Property Active As IElement Implements IDocument.Active
    Public Property ActiveLinkColor As String Implements IDocument.ActiveLinkColor
    Public ReadOnly Property Anchors As IElementCollection Implements IDocument.Anchors
    Public ReadOnly Property Applets As IElementCollection Implements IDocument.Applets
    Public Property Background As String Implements IDocument.Background
    Public Property BackColor As String Implements IDocument.BackColor
    Public ReadOnly Property Body As IElement Implements IDocument.Body
    Public Property Charset As String Implements IDocument.Charset
    Public Property Cookie As String Implements IDocument.Cookie
    Private Shared Function Parse(source As String) As HtmlNode
        Dim parsed As New HtmlDocument()
        parsed.LoadHtml(source)
        Return parsed.DocumentNode
    End Function

    Public ReadOnly Property DocumentElement As IElement Implements IDocument.DocumentElement
        Get
            Return New Element(Me, If(Html.SelectSingleNode("//html"), Html))
        End Get
    End Property
    Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType
    Public ReadOnly Property Domain As String Implements IDocument.Domain
    Public Property ForeColor As String Implements IDocument.ForeColor
    Public ReadOnly Property Forms As IElementCollection Implements IDocument.Forms
    Public ReadOnly Property Images As IElementCollection Implements IDocument.Images
    Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation
    Public Property LinkColor As String Implements IDocument.LinkColor
    Public ReadOnly Property Links As IElementCollection Implements IDocument.Links
    Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets
    ''' <summary>
    ''' Setting the title is ignored; in a DOM it changes the page's title element.
    ''' </summary>
    Public Property Title As String Implements IDocument.Title
        Get
            Return HtmlEntity.DeEntitize(If(Html.SelectSingleNode("//title")?.InnerText, ""))
        End Get
        Set(value As String)
        End Set
    End Property
    Public ReadOnly Property Url As String Implements IDocument.Url
    Public Property VisitedLinkColor As String Implements IDocument.VisitedLinkColor
    Public ReadOnly Property Window As IWindow Implements IDocument.Window
    Public Function CreateAttribute([name] As String) As IAttribute Implements IDocument.CreateAttribute
        Return Nothing
    End Function
    Public Function CreateElement(tagName As String) As IElement Implements IDocument.CreateElement
        Return Nothing
    End Function
    Public Function GetElementById(id As String) As IElement Implements IDocument.GetElementById
        Dim found As HtmlNode = Html.OwnerDocument.GetElementbyId(id)
        Return If(found Is Nothing, Nothing, New Element(Me, found))
    End Function
    ''' <summary>
    ''' With nothing laid out, no element is found at a point.
    ''' </summary>
    Public Function GetElement(x As Integer, y As Integer) As IElement Implements IDocument.GetElement
        Return Nothing
    End Function
    ''' <summary>
    ''' The name "*" matches no element here, whereas a DOM gives every element for it.
    ''' </summary>
    Public Function GetElementsByTagName(id As String) As IElementCollection Implements IDocument.GetElementsByTagName
        Return New ElementList(Me, Html.Descendants(id.ToLowerInvariant()))
    End Function
    ''' <summary>
    ''' Write changes nothing, unlike a browser.
    ''' </summary>
    Public Sub Write(text As String) Implements IDocument.Write
    End Sub
    ''' <summary>
    ''' No script is run, and the result is always Nothing.
    ''' </summary>
    Public Function InvokeScript(script As String) As String Implements IDocument.InvokeScript
        Return Nothing
    End Function
    Public Function IDocument_GetHashCode() As Integer Implements IDocument.GetHashCode
        Return Html.GetHashCode()
    End Function
End Class

Public Class Element
    Inherits Node
    Implements IElement

    Friend Sub New(page As Document, html As HtmlNode)
        MyBase.New(page, html)
    End Sub
    Public ReadOnly Property All As IElementCollection Implements IElement.All
        Get
            Return New ElementList(Page, Html.Descendants().Where(Function(n) n.NodeType = HtmlNodeType.Element))
        End Get
    End Property
    ''' <summary>
    ''' Children stays Nothing though All works, and each size, offset and scroll position below
    ''' reads zero, as nothing is laid out.
    ''' </summary>
    Public ReadOnly Property Children As IElementCollection Implements IElement.Children
    Public ReadOnly Property ClientWidth As Integer Implements IElement.ClientWidth
    Public ReadOnly Property ClientHeight As Integer Implements IElement.ClientHeight
    Public ReadOnly Property ScrollHeight As Integer Implements IElement.ScrollHeight
    Public ReadOnly Property ScrollWidth As Integer Implements IElement.ScrollWidth
    Public Property ScrollLeft As Integer Implements IElement.ScrollLeft
    Public Property ScrollTop As Integer Implements IElement.ScrollTop
    Public ReadOnly Property OffsetHeight As Integer Implements IElement.OffsetHeight
    Public ReadOnly Property OffsetWidth As Integer Implements IElement.OffsetWidth
    Public ReadOnly Property OffsetLeft As Integer Implements IElement.OffsetLeft
    Public ReadOnly Property OffsetTop As Integer Implements IElement.OffsetTop
    Public ReadOnly Property OffsetParent As IElement Implements IElement.OffsetParent
    Public Property InnerText As String Implements IElement.InnerText
        Get
            Return HtmlEntity.DeEntitize(Html.InnerText)
        End Get
        Set(value As String)
            Html.InnerHtml = HtmlDocument.HtmlEncode(value)
        End Set
    End Property
    ''' <summary>
    ''' InnerHTML is not tied to the page: it reads Nothing until set, and setting it changes no
    ''' element, unlike a DOM.
    ''' </summary>
    Public Property InnerHTML As String Implements IElement.InnerHTML
    Public Property OuterText As String Implements IElement.OuterText
    ''' <summary>
    ''' Setting OuterHTML is ignored, whereas a DOM replaces the element with the parsed markup.
    ''' </summary>
    Public Property OuterHTML As String Implements IElement.OuterHTML
        Get
            Return Html.OuterHtml
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property Style As String Implements IElement.Style
    Public Property TabIndex As Integer Implements IElement.TabIndex
    Public ReadOnly Property TagName As String Implements IElement.TagName
        Get
            Return Html.Name.ToUpperInvariant()
        End Get
    End Property
    Public Property Disabled As Boolean Implements IElement.Disabled
    Public ReadOnly Property ContentStream As System.IO.Stream Implements IElement.ContentStream
    Public Function IElement_AppendChild(child As IElement) As IElement Implements IElement.AppendChild
        Return Nothing
    End Function
    ''' <summary>
    ''' Blur, Focus and ScrollIntoView do nothing, as no page is shown.
    ''' </summary>
    Public Sub Blur() Implements IElement.Blur
    End Sub
    Public Sub Focus() Implements IElement.Focus
    End Sub
    Public Function HasAttribute([name] As String) As Boolean Implements IElement.HasAttribute
        Return Html.Attributes.Contains(name.ToLowerInvariant())
    End Function
    Public Function GetAttribute([name] As String) As String Implements IElement.GetAttribute
        Return Html.GetAttributeValue(name.ToLowerInvariant(), "")
    End Function
    Public Function GetElementsByTagName(id As String) As IElementCollection Implements IElement.GetElementsByTagName
        Return New ElementList(Page, Html.Descendants(id.ToLowerInvariant()))
    End Function
    Public Function IElement_GetHashCode() As Integer Implements IElement.GetHashCode
        Return Html.GetHashCode()
    End Function
    Public Sub ScrollIntoView(alignWithTop As Boolean) Implements IElement.ScrollIntoView
    End Sub
    Public Sub SetAttribute([name] As String, value As String) Implements IElement.SetAttribute
        Html.SetAttributeValue(name.ToLowerInvariant(), value)
    End Sub
End Class

Public Class ElementList
    Inherits ArrayList
    Implements IElementCollection, INodeList

    Friend Sub New(page As Document, nodes As IEnumerable(Of HtmlNode))
        MyBase.New(nodes.Select(Function(n) New Element(page, n)).ToList())
    End Sub
    Public Property IElementCollection_Item(index As Integer) As IElement Implements IElementCollection.Item
        Get
            Return CType(Me(index), IElement)
        End Get
        Set(value As IElement)
            Me(index) = value
        End Set
    End Property
    Public Function IElementCollection_GetHashCode() As Integer Implements IElementCollection.GetHashCode
        Return MyBase.GetHashCode()
    End Function
    Public Property INodeList_Item(index As Integer) As INode Implements INodeList.Item
        Get
            Return CType(Me(index), INode)
        End Get
        Set(value As INode)
            Me(index) = value
        End Set
    End Property
    Public Function INodeList_GetHashCode() As Integer Implements INodeList.GetHashCode
        Return MyBase.GetHashCode()
    End Function
End Class

