' Turns a live program's details into a short text summary and asks the host to show it as a
' balloon tip by raising RequestShowBalloonTip. ExecuteAlert does all the work: it builds the body
' line by line in a StringBuilder, then passes it with the title and Uri through
' OnRequestShowBalloonTip. Initialize does nothing, and the options, action and program-started
' entry points throw. The other declared events are never raised here.
Imports System.Text
Imports Alsario.NamaAlert.Model

''' <summary>
''' バルーン通知プラグインを提供します。
''' </summary>
<PluginAttribute("F1E417E1-EF49-4e5d-8783-F9A882AF7FBD", _
                 HasAlertFunction:=True)> _
Public Class BalloonAlert
    Implements IPlugin

    ''' <summary>
    ''' アラートウィンドウ表示要求イベント。
    ''' </summary>
    Public Event RequestShowAlertWindow As EventHandler(Of ShowAlertWindowEventArgs) Implements IPlugin.RequestShowAlertWindow

    ''' <summary>
    ''' バルーン表示要求イベント。
    ''' </summary>
    Public Event RequestShowBalloonTip As EventHandler(Of ShowBalloonTipEventArgs) Implements IPlugin.RequestShowBalloonTip

    ''' <summary>
    ''' URI を開く要求イベント。
    ''' </summary>
    Public Event RequestOpenUri As EventHandler(Of OpenUriEventArgs) Implements IPlugin.RequestOpenUri

    ''' <summary>
    ''' システムメッセージ発生イベント。
    ''' </summary>
    Public Event SendSystemMessage As EventHandler(Of SystemMessageEventArgs) Implements IPlugin.SendSystemMessage

    ''' <summary>
    ''' 設定の保存要求イベント。
    ''' </summary>
    Public Event RequestSaveSettings As EventHandler(Of SaveSettingsEventArgs) Implements IPlugin.RequestSaveSettings

    ''' <summary>
    ''' プラグインの初期化を行います。
    ''' </summary>
    ''' <param name="settings">プラグインの設定</param>
    Public Sub Initialize(ByVal settings As IPluginSettings) Implements IPlugin.Initialize
    End Sub


    ''' <summary>
    ''' The attribute marks only the alert function, so the host must not call this; it always
    ''' throws NotSupportedException.
    ''' </summary>
    Public Sub EditOptions(ByVal dialogOwner As System.Windows.Window) Implements IPlugin.EditOptions
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' 予告・通知を行います。
    ''' </summary>
    ''' <param name="program">ライブ番組情報</param>
    Public Sub ExecuteAlert(ByVal program As LiveProgram) Implements IPlugin.ExecuteAlert
        '要約
        '-----------------------
        ' 番組タイトル
        ' 番組説明
        ' コミュニティ名 (生主の名前)
        ' [予約][限定][タグ][顔出]
        '-----------------------

        Dim sb As New StringBuilder
        Dim content As String
        With program

            ' Collapses each run of line breaks, including whitespace between them, into one CRLF,
            ' which removes blank lines. For example, "a\n  \nb" becomes "a\r\nb". A lone "\n" is
            ' left as it is, because the pattern needs at least two break characters.
            content = System.Text.RegularExpressions.Regex.Replace(.Content, _
                                                                                 "[\n\r]+\s*[\n\r]+", _
                                                                                 vbCrLf, _
                                                                                 Text.RegularExpressions.RegexOptions.Singleline)
            ' Trim drops leading and trailing whitespace and breaks left by the replacement before
            ' the description line is closed.
            sb.Append(content.Trim & vbCrLf)
            sb.Append(.Station.Name)
            ' Only a Nothing caster name is skipped; an empty string still adds " ()".
            If (.CasterName IsNot Nothing) Then sb.Append(" (" & .CasterName & ")")
            sb.Append(vbCrLf)

            ' Only official broadcasts get the reserved tag; community broadcasts never show it,
            ' even when reserved.
            If (.Station.Kind = StationKind.Official AndAlso .IsReserved) Then
                sb.Append("[予約]")
            ElseIf (.Station.Kind = StationKind.Community) Then
                '特に表記しない
            End If

            ' Flags are appended with no separator, so they form one line such as "[予約][限定][顔出]".
            If (.IsMemberOnly) Then
                sb.Append("[限定]")
            End If

            If (.OfficialTag <> "") Then
                Dim tagReplace As New Dictionary(Of String, String)

                '最初 : 元の文字列
                '二番目 : 置換後の文字列
                tagReplace.Add("一般(その他)", "一般")
                tagReplace.Add("演奏してみた", "演奏")
                tagReplace.Add("歌ってみた", "歌")
                tagReplace.Add("踊ってみた", "踊")
                tagReplace.Add("ゲーム実況", "ゲーム")
                tagReplace.Add("動画紹介・リクエスト", "動リク")

                ' Any non-empty tag is wrapped in brackets exactly as given, for example
                ' "[ゲーム実況]".
                sb.Append(String.Format(Globalization.CultureInfo.CurrentCulture, "[{0}]", .OfficialTag))

            End If

            If (.IsFace) Then
                sb.Append("[顔出]")
            End If
            ' The event is raised synchronously. If no handler is attached, the summary is built
            ' and then discarded.
            OnRequestShowBalloonTip(New ShowBalloonTipEventArgs(New BalloonTipContext(.Title, sb.ToString, .Uri)))
        End With
    End Sub

    ''' <summary>
    ''' アクションを実行します。
    ''' </summary>
    ''' <param name="program">ライブ番組情報</param>
    Public Sub ExecuteAction(ByVal program As LiveProgram) Implements IPlugin.ExecuteAction
        ' Actions are not supported, so calling this always throws.
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' LiveProgramStartedの実行に利用するアクションを実行します。
    ''' </summary>
    ''' <param name="liveProgram">ライブ番組情報</param>
    Public Sub ExecuteWhenLiveProgramStarted(ByVal liveProgram As LiveProgram) Implements IPlugin.ExecuteWhenLiveProgramStarted
        ' Calling this always throws, like the other unsupported entry points.
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' バルーン表示要求イベントを発生させます。
    ''' </summary>
    ''' <param name="e">イベント情報</param>
    Protected Sub OnRequestShowBalloonTip(ByVal e As ShowBalloonTipEventArgs)
        ' The plugin itself is passed as sender so handlers can tell which plugin made the
        ' request.
        RaiseEvent RequestShowBalloonTip(Me, e)
    End Sub

End Class
