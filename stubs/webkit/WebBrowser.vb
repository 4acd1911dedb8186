' Stand-in browser engine: Mono's WebBrowser has none here, and loads this assembly (mono-webkit) when
' MONO_BROWSER_ENGINE=webkit. It renders nothing: it keeps the page, its body and its url, raises the
' load and new-window events, and prints what a real engine would show.
' Visual Basic cannot declare IWebBrowser.CreateNewWindow, an event whose delegate returns a value, so
' the engine is a proxy: Mono.WebKit.WebBrowser is created as a transparent proxy that casts to
' IWebBrowser, INavigation, IDocument and IElement, and each call reaches Engine.Invoke by name. One
' engine serves as the browser, its navigation, its document and the document's body.
Imports System.Net
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Text
Imports Mono.WebBrowser

Namespace Mono.WebKit
    <EngineProxy>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Class EngineProxyAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return New Engine().GetTransparentProxy()
        End Function
    End Class

    Class Engine
        Inherits RealProxy
        Implements Runtime.Remoting.IRemotingTypeInfo

        ' Property values and event handlers, by member name.
        Dim values As New Dictionary(Of String, Object)

        Sub New()
            MyBase.New(GetType(IWebBrowser))
        End Sub

        Public Property TypeName As String Implements Runtime.Remoting.IRemotingTypeInfo.TypeName

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements Runtime.Remoting.IRemotingTypeInfo.CanCastTo
            Return fromType.Namespace.StartsWith("Mono.WebBrowser")
        End Function

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            ' The proxy stands in place of the object, so its constructor call is answered with the proxy.
            If TypeOf msg Is Runtime.Remoting.Activation.IConstructionCallMessage Then
                Return Runtime.Remoting.Services.EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
            End If
            Dim c As IMethodCallMessage = msg
            Dim name As String = c.MethodName
            Dim result As Object = Nothing
            If name = "Load" Then
                result = True
            ElseIf name = "Go" AndAlso c.ArgCount = 1 AndAlso TypeOf c.Args(0) Is String Then
                Go(c.Args(0))
            ElseIf name.StartsWith("add_") Then
                values(name.Substring(4)) = [Delegate].Combine(Value(name.Substring(4)), c.Args(0))
            ElseIf name.StartsWith("remove_") Then
                values(name.Substring(7)) = [Delegate].Remove(Value(name.Substring(7)), c.Args(0))
            ElseIf name = "set_InnerHTML" Then
                values("InnerHTML") = c.Args(0)
                Console.WriteLine("browser: body " & c.Args(0))
            ElseIf name.StartsWith("set_") Then
                values(name.Substring(4)) = c.Args(0)
            ElseIf {"get_Navigation", "get_Document", "get_Body", "get_DocumentElement", "get_Owner"}.Contains(name) Then
                result = GetTransparentProxy()
            ElseIf name.StartsWith("get_") Then
                result = Value(name.Substring(4))
            End If
            ' Every other member does nothing and answers its type's default.
            Dim returns As Type = DirectCast(c.MethodBase, Reflection.MethodInfo).ReturnType
            If result Is Nothing AndAlso returns.IsValueType AndAlso returns IsNot GetType(Void) Then result = Activator.CreateInstance(returns)
            Return New ReturnMessage(result, Nothing, 0, Nothing, c)
        End Function

        Function Value(name As String) As Object
            Dim v As Object = Nothing
            values.TryGetValue(name, v)
            Return v
        End Function

        ' An http page is fetched through the same proxy setting as the player; any other url is an empty page.
        Sub Go(url As String)
            Dim page As String = ""
            If url.StartsWith("http") Then
                Try
                    Using client As New WebClient With {.Encoding = Encoding.UTF8}
                        page = client.DownloadString(url)
                    End Using
                Catch ex As WebException
                    page = ex.Message
                End Try
            End If
            values("Url") = url
            values("Style") = ""
            values("InnerHTML") = page
            Console.WriteLine("browser: page " & url)
            Raise("LoadStarted", New LoadStartedEventArgs(url, ""))
            Raise("LoadCommited", New LoadCommitedEventArgs(url))
            Raise("LoadFinished", New LoadFinishedEventArgs(url))
            If page.Contains("window.open(") AndAlso Value("CreateNewWindow") IsNot Nothing Then
                ' The player's handler answers True when it cancels the new window.
                If Raise("CreateNewWindow", New CreateNewWindowEventArgs(False)) Then
                    Console.WriteLine("browser: popup refused")
                Else
                    Console.WriteLine("browser: popup allowed")
                End If
            End If
        End Sub

        Function Raise(name As String, e As EventArgs) As Object
            Dim handler As [Delegate] = Value(name)
            If handler Is Nothing Then Return Nothing
            Return handler.DynamicInvoke(GetTransparentProxy(), e)
        End Function
    End Class
End Namespace
