' Scans a folder's DLL files for public, non-abstract classes that implement an interface named
' IPlugin and carry PluginAttribute, recording each match as the file path plus the attribute's
' GUID. The public FindPlugins returns that list directly. FindPluginsAsync runs the same scan on
' a new thread through the private Object overload, which copies the results into
' PluginsFoundEventArgs and raises PluginsFound. When a file fails to load or inspect,
' SendSystemMessage reports an error and the scan moves on to the next file.
Imports Alsario.NamaAlert.Model
Imports System.IO
Imports System.Reflection
Imports Alsario.NamaAlert.Extension

''' <summary>
''' 拡張機能ファイルの情報
''' </summary>
Public Class PluginFileInfo

    ''' <summary>
    ''' 拡張機能ファイルのパス
    ''' </summary>
    Private _Path As String
    ''' <summary>
    ''' ファイル内の拡張機能を表すGUID
    ''' </summary>
    Private _Guid As Guid

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="path">拡張機能ファイルのパス</param>
    ''' <param name="guid">ファイル内の拡張機能を表すGUID</param>
    Public Sub New(ByVal path As String, ByVal guid As Guid)
        _Path = path
        _Guid = guid
    End Sub

    ''' <summary>
    ''' 拡張機能ファイルのパス
    ''' </summary>
    ReadOnly Property Path() As String
        Get
            Return _Path
        End Get
    End Property

    ''' <summary>
    ''' ファイル内の拡張機能を表すGUID
    ''' </summary>
    ReadOnly Property Guid() As Guid
        Get
            Return _Guid
        End Get
    End Property

End Class

''' <summary>
''' 拡張機能のファイルを探索するクラス
''' </summary>
Public Class PluginFinder
    Implements ISystemMessageSender

    ''' <summary>
    ''' 拡張機能を発見したことを通知する
    ''' </summary>
    Public Event PluginsFound As EventHandler(Of PluginsFoundEventArgs)
    ''' <summary>
    ''' 拡張機能を発見したことを通知する
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overridable Sub OnPluginsFound(ByVal e As PluginsFoundEventArgs)
        RaiseEvent PluginsFound(Me, e)
    End Sub

    ''' <summary>
    ''' システムメッセージを送信したことを知らせる
    ''' </summary>
    Public Event SendSystemMessage As EventHandler(Of SystemMessageEventArgs) Implements Model.ISystemMessageSender.SendSystemMessage
    ''' <summary>
    ''' システムメッセージを送信したことを知らせる
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overridable Sub OnSendSystemMessage(ByVal e As SystemMessageEventArgs)
        RaiseEvent SendSystemMessage(Me, e)
    End Sub

    ''' <summary>
    ''' 拡張機能を探索し、その一覧を返します。
    ''' </summary>
    ''' <param name="path">拡張機能のファイルを探索するフォルダのパス</param>
    Public Function FindPlugins(ByVal path As String) As IList(Of PluginFileInfo)
        Dim result As New List(Of PluginFileInfo)
        ' A missing folder returns an empty list and sends no message.
        If Not Directory.Exists(path) Then Return result
        Dim files As String() = Directory.GetFiles(path, "*.dll")

        For Each file In files
            Try
                ' If loading or GetTypes throws, none of that file's types are added. Entries
                ' already added before an exception inside the loop stay in the result.
                Dim asm As Assembly = Assembly.LoadFrom(file)
                For Each t As Type In asm.GetTypes()
                    If Not t.IsClass() OrElse Not t.IsPublic() OrElse t.IsAbstract Then Continue For
                    ' GetInterface matches by simple name, so an interface called IPlugin in any
                    ' namespace qualifies.
                    If t.GetInterface("IPlugin") Is Nothing Then Continue For
                    If t.GetCustomAttributes(GetType(PluginAttribute), True).Count = 0 Then Continue For
                    ' Only the first PluginAttribute is used. A DLL holding several plugin classes
                    ' yields one entry per class, so the same path can appear more than once.
                    Dim attr As PluginAttribute = CType(t.GetCustomAttributes(GetType(PluginAttribute), True).First, PluginAttribute)
                    result.Add(New PluginFileInfo(file, attr.Guid))
                Next
            Catch ex As Exception
                OnSendSystemMessage(New SystemMessageEventArgs(SystemMessageKind.Error, "プラグイン探索: " & ex.Message))
            End Try
        Next

        Return result
    End Function

    ''' <summary>
    ''' 拡張機能の探索を行う非同期メソッドから呼び出されるメソッド
    ''' </summary>
    ''' <param name="obj"></param>
    Private Sub FindPlugins(ByVal obj As Object)
        ' The cast throws on the worker thread if obj is not a String.
        Dim path As String = CType(obj, String)
        Dim plugins As IList(Of PluginFileInfo) = FindPlugins(path)
        Dim e As New PluginsFoundEventArgs
        For Each plugin In plugins
            e.Info.Add(plugin)
        Next
        ' When nothing is found, no event is raised, so an empty scan and a missing folder look
        ' the same to subscribers.
        If e.Info.Count > 0 Then OnPluginsFound(e)
    End Sub

    ''' <summary>
    ''' プラグインを非同期で探索します
    ''' </summary>
    ''' <param name="path">拡張機能のファイルを探索するフォルダのパス</param>
    Public Sub FindPluginsAsync(ByVal path As String)
        ' Both events are raised on this new thread, not the caller's. As a foreground thread, it
        ' keeps the process alive until the scan finishes.
        Dim thr As New Threading.Thread(AddressOf FindPlugins)
        thr.Start(path)
    End Sub

End Class

''' <summary>
''' 拡張機能の発見を表すイベントの引数
''' </summary>
Public Class PluginsFoundEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' 発見された拡張機能ファイルの情報リスト
    ''' </summary>
    Private _Info As New List(Of PluginFileInfo)

    ''' <summary>
    ''' 発見された拡張機能ファイルの情報リスト
    ''' </summary>
    ReadOnly Property Info() As IList(Of PluginFileInfo)
        Get
            ' Returns the internal list itself, so callers can change the event's contents.
            Return _Info
        End Get
    End Property

End Class
