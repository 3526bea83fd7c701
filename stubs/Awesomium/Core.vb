' Stand-in for the Awesomium engine's Awesomium.Core: the types that the reader uses, holding its
' settings and carrying its calls. It is no renderer: it runs no script and loads nothing.
Namespace Awesomium.Core

    Public Enum LogLevel
        Normal
        Verbose
    End Enum

    Public Enum WebViewType
        Offscreen
    End Enum

    Public Class WebConfig
        Public Property LogLevel As LogLevel = LogLevel.Normal
    End Class

    Public NotInheritable Class WebCore
        Private Shared _config As WebConfig

        Public Shared ReadOnly Property IsRunning As Boolean
            Get
                Return _config IsNot Nothing
            End Get
        End Property

        Friend Shared ReadOnly Property Verbose As Boolean
            Get
                Return IsRunning AndAlso _config.LogLevel = LogLevel.Verbose
            End Get
        End Property

        Public Shared Sub Initialize(config As WebConfig)
            _config = config
        End Sub
    End Class

    Public Class WebPreferences
        ''' <summary>
        ''' The smart argument is ignored and every preference starts False; in Awesomium, smart
        ''' True gives the view its recommended default preferences instead.
        ''' </summary>
        Public Sub New(smart As Boolean)
        End Sub

        Public Property FileAccessFromFileURL As Boolean
        Public Property UniversalAccessFromFileURL As Boolean
    End Class

    Public Delegate Sub JavascriptMethodEventHandler(sender As Object, e As JavascriptMethodEventArgs)

    Public Class JavascriptMethodEventArgs
        Inherits EventArgs

        Friend Sub New(mustReturnValue As Boolean, arguments As Object())
            Me.MustReturnValue = mustReturnValue
            Me.Arguments = arguments
        End Sub

        Public ReadOnly Property MustReturnValue As Boolean
        Public ReadOnly Property Arguments As Object()
        Public Property Result As Object
    End Class

    ''' <summary>
    ''' A global object of the page. Disposing this wrapper keeps its bindings; Invoke plays the
    ''' page's call of a bound method.
    ''' </summary>
    Public Class JSObject
        Implements IDisposable

        Private ReadOnly methods As New Dictionary(Of String, KeyValuePair(Of Boolean, JavascriptMethodEventHandler))

        Public Sub Bind(name As String, returnValue As Boolean, handler As JavascriptMethodEventHandler)
            methods(name) = New KeyValuePair(Of Boolean, JavascriptMethodEventHandler)(returnValue, handler)
        End Sub

        Public Function Invoke(name As String, ParamArray args As Object()) As Object
            Dim method = methods(name)
            Dim e As New JavascriptMethodEventArgs(method.Key, args)
            method.Value.Invoke(Me, e)
            Return e.Result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class UrlEventArgs
        Inherits EventArgs

        Friend Sub New(url As Uri)
            Me.Url = url
        End Sub

        Public ReadOnly Property Url As Uri
    End Class

    Public Class WebViewEventArgs
        Inherits EventArgs
    End Class

    Public Class ContextMenuEventArgs
        Inherits EventArgs

        Public Property Handled As Boolean
    End Class

    Public Class ConsoleMessageEventArgs
        Inherits EventArgs

        Public Property Message As String
    End Class

End Namespace
