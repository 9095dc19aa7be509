Imports System.ComponentModel
Imports System.Net
Imports System.Threading
Imports System.Xml
Imports System.Xml.Linq

Namespace LiveStreaming
    ''' <summary>
    ''' Fetches a broadcast's publish status. LoadAsync fills Token, AllowVote and User on a worker
    ''' thread and reports the result through LoadCompleted.
    ''' </summary>
    Public Class PublishStatus
        Inherits IdClientBase
        ''' <summary>
        ''' The URL to download Publish status XML.
        ''' </summary>
        Protected Const PublishStatusUrlFormat As String = "http://live.nicovideo.jp/api/getpublishstatus?v={0}"
        ''' <summary>
        ''' Occurs when asynchronous operation is completed.
        ''' </summary>
        Public Event LoadCompleted As EventHandler(Of AsyncCompletedEventArgs)
        ''' <summary>
        ''' Called when <see cref="LoadCompleted" /> event is occured.
        ''' </summary>
        ''' <param name="e">Contains event parameters.</param>
        ''' <remarks>
        ''' Due to Code Analysis (FxCop) CA1030 (Use events where appropriate), 
        ''' this method raises the event <see cref="LoadCompleted" />.
        ''' </remarks>
        Protected Sub OnLoadCompleted(ByVal e As AsyncCompletedEventArgs)
            ' This is called from the worker thread started in LoadAsync, so handlers run there
            ' and not on the thread that called LoadAsync.
            RaiseEvent LoadCompleted(Me, e)
        End Sub

        ''' <summary>
        ''' The token for connection to live.
        ''' </summary>
        Public ReadOnly Property Token As String
        ''' <summary>
        ''' Indicates accepts vote or not. 
        ''' </summary>
        ''' <value>
        ''' If True, the user can vote Greate.
        ''' </value>
        Public ReadOnly Property AllowVote As Boolean
        ''' <summary>
        ''' Represents the live owner.
        ''' </summary>
        Public ReadOnly Property User As User

        ''' <summary>
        ''' Initializes the <see cref="PublishStatus" /> instance.
        ''' </summary>
        Public Sub New()
            CookieUri = New Uri("http://live.nicovideo.jp")
        End Sub

        ''' <summary>
        ''' Loads the <see cref="PublishStatus" />.
        ''' </summary>
        ''' <param name="liveId">
        ''' The lIve Id ("lv..." or number).
        ''' </param>
        ''' <param name="userSession">
        ''' The user session cookie.
        ''' </param>
        ''' <returns>
        ''' Load <see cref="PublishStatus" />.
        ''' </returns>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="liveId" /> or <paramref name="userSession" /> is Nothing.
        ''' </exception>
        ''' <exception cref="NicoVideoException">
        ''' The live program is unavailable.<br/>
        ''' Possibly the Id is wrong, not on public or the authentication failed.
        ''' </exception>
        Public Overloads Shared Function Load(ByVal liveId As Id, ByVal userSession As Cookie) As PublishStatus
            Dim publishStatus As New PublishStatus
            Dim waitHandle As New ManualResetEvent(False)
            Dim ex As Exception = Nothing
            ' The handler is attached before LoadAsync starts the thread. Attached later, a fast
            ' completion could be missed and WaitOne would never return.
            AddHandler publishStatus.LoadCompleted, Sub(sender, e)
                                                        ex = e.Error
                                                        waitHandle.Set()
                                                    End Sub
            ' Null arguments throw here synchronously, before any wait, so they never leave the
            ' caller blocked.
            publishStatus.LoadAsync(liveId, userSession)
            waitHandle.WaitOne()
            If ex IsNot Nothing Then
                ' A failed load is thrown on the calling thread as the exception the worker
                ' caught.
                Throw ex
            End If
            Return publishStatus
        End Function

        ''' <summary>
        ''' Loads the <see cref="PublishStatus" /> asychronously on a separate thread.
        ''' </summary>
        ''' <param name="liveId">
        ''' The lIve Id ("lv..." or number).
        ''' </param>
        ''' <param name="userSession">
        ''' The user session cookie.
        ''' </param>
        ''' <exception cref="ArgumentNullException">
        ''' <paramref name="liveId" /> or <paramref name="userSession" /> is Nothing.
        ''' </exception>
        Public Sub LoadAsync(ByVal liveId As Id, ByVal userSession As Cookie)
            If liveId Is Nothing Then
                Throw New ArgumentNullException("liveId")
            End If
            If userSession Is Nothing Then
                Throw New ArgumentNullException("userSession")
            End If
            Me.Id = liveId
            Me.UserSession = userSession

            ' Every exception from fetching and parsing is caught and passed in the event args, so
            ' none is thrown on this thread.
            Dim thread As New Thread(Sub()
                                         Dim e As AsyncCompletedEventArgs = Nothing
                                         Try
                                             Dim content As String = GetContent(New Uri(String.Format(PublishStatusUrlFormat, liveId)))
                                             Fill(content)
                                             e = New AsyncCompletedEventArgs(Nothing, False, False)
                                         Catch ex As Exception
                                             e = New AsyncCompletedEventArgs(ex, False, False)
                                         End Try
                                         ' The event is raised exactly once per load, after the
                                         ' Try, so an exception from a handler is not reported as
                                         ' a load error.
                                         OnLoadCompleted(e)
                                     End Sub)
            thread.Start()
        End Sub

        Private Sub Fill(ByVal xmlDocumentText As String)
            Dim xmlDocument As XDocument = Nothing
            Try
                xmlDocument = XDocument.Parse(xmlDocumentText)
            Catch ex As XmlException
                Throw New NicoVideoException(Nothing, ex)
            End Try
            ' 例外はNicoVideoExceptionをスローする（Nothingは不可）
            If xmlDocument.<getpublishstatus>.@status.ToUpperInvariant <> "OK" Then
                ' The status check ignores case, so "ok" also passes. Any other status carries the
                ' service's error code and description.
                Throw New NicoVideoException(xmlDocument.<getpublishstatus>.@status, _
                                             xmlDocument.<getpublishstatus>.<error>.<code>.Value, _
                                             xmlDocument.<getpublishstatus>.<error>.<description>.Value)
            End If
            Try
                ' 初期化処理
                _Token = xmlDocument.<getpublishstatus>.<stream>.<token>.Value
                ' Only the exact text "1" means True, and a missing element gives Nothing and so
                ' False. The same rule applies to is_premium.
                _AllowVote = xmlDocument.<getpublishstatus>.<stream>.<allow_vote>.Value = "1"
                Dim userId As String = xmlDocument.<getpublishstatus>.<user>.<user_id>.Value
                ' Without user_id, User is left unassigned. A new instance keeps Nothing, and a
                ' reused one keeps the previous owner.
                If userId IsNot Nothing Then
                    _User = New User(New Id(userId))
                    _User.IsPremium = xmlDocument.<getpublishstatus>.<user>.<is_premium>.Value = "1"
                    _User.Name = xmlDocument.<getpublishstatus>.<user>.<nickname>.Value
                End If
            Catch ex As Exception
                ' Any failure while reading the fields is wrapped with the status but with no
                ' error code or description.
                Throw New NicoVideoException(xmlDocument.<getpublishstatus>.@status, Nothing, Nothing, ex)
            End Try
        End Sub
    End Class
End Namespace
