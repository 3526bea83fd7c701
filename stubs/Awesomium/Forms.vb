' Stand-in for the Awesomium engine's Awesomium.Windows.Forms: a control that keeps and paints
' its address and raises the view's events. It is no renderer: it runs no script and loads nothing.
Imports System.ComponentModel
Imports Awesomium.Core

Namespace Awesomium.Windows.Forms

    Public Class WebSessionProvider
        Inherits Component

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property DataPath As String
        Public Property Preferences As WebPreferences
        Public ReadOnly Property Views As New List(Of WebControl)
    End Class

    Public Class WebControl
        Inherits Control

        Private _source As Uri
        Private ReadOnly globals As New Dictionary(Of String, JSObject)

        Public Event DocumentReady As EventHandler(Of UrlEventArgs)
        Public Event AddressChanged As EventHandler(Of UrlEventArgs)
        Public Event ShowContextMenu As EventHandler(Of ContextMenuEventArgs)
        Public Event NativeViewInitialized As EventHandler(Of WebViewEventArgs)
        Public Event ConsoleMessage As EventHandler(Of ConsoleMessageEventArgs)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property ViewType As WebViewType

        ''' <summary>
        ''' Going to an address raises AddressChanged, then DocumentReady unless a handler of
        ''' AddressChanged has already gone elsewhere.
        ''' </summary>
        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                Invalidate()
                RaiseEvent AddressChanged(Me, New UrlEventArgs(value))
                If _source Is value Then RaiseEvent DocumentReady(Me, New UrlEventArgs(value))
            End Set
        End Property

        Public Sub Reload(ignoreCache As Boolean)
            RaiseEvent DocumentReady(Me, New UrlEventArgs(_source))
        End Sub

        ''' <summary>
        ''' Runs nothing; with WebCore's LogLevel Verbose it writes the script to standard output.
        ''' </summary>
        Public Sub ExecuteJavascript(script As String)
            If WebCore.Verbose Then Console.WriteLine(script)
        End Sub

        Public Function CreateGlobalJavascriptObject(name As String) As JSObject
            If Not globals.ContainsKey(name) Then globals(name) = New JSObject()
            Return globals(name)
        End Function

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            RaiseEvent NativeViewInitialized(Me, New WebViewEventArgs())
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If e.Button = MouseButtons.Right Then RaiseEvent ShowContextMenu(Me, New ContextMenuEventArgs())
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If _source IsNot Nothing Then e.Graphics.DrawString(_source.AbsoluteUri, Font, Brushes.Black, 4, 4)
        End Sub
    End Class

End Namespace
