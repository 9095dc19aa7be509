''' <summary>
''' Holds SMTP delivery options as notifying properties that SerializableClass persists: the
''' addresses, server, port, credentials, SSL flag and an encoding name. Encodings lists the choices
''' for Encoding, but nothing here makes Encoding hold one of them.
''' </summary>
Public Class MailSettings
	Inherits SerializableClass

	Private _toAddress As String
	Public Property ToAddress() As String
		Get
			Return _toAddress
		End Get
		Set(ByVal value As String)
			_toAddress = value
			OnPropertyChanged("ToAddress")
		End Set
	End Property

	Private _fromAddress As String
	Public Property FromAddress() As String
		Get
			Return _fromAddress
		End Get
		Set(ByVal value As String)
			_fromAddress = value
			OnPropertyChanged("FromAddress")
		End Set
	End Property

	Private _smtpServer As String
	Public Property SmtpServer() As String
		Get
			Return _smtpServer
		End Get
		Set(ByVal value As String)
			_smtpServer = value
			OnPropertyChanged("SmtpServer")
		End Set
	End Property

	''' <summary>
	''' This starts at 0 when it is never set or is absent from the stored XML, since no constructor
	''' assigns it.
	''' </summary>
	Private _port As Integer
	Public Property Port() As Integer
		Get
			Return _port
		End Get
		Set(ByVal value As Integer)
			_port = value
			OnPropertyChanged("Port")
		End Set
	End Property

	''' <summary>
	''' A fresh list is built on each read, so changes to the returned list are lost. It is
	''' read-only and not an ObservableCollection, so it is never serialized.
	''' </summary>
	Public ReadOnly Property Encodings() As IList(Of String)
		Get
			Dim myList As New List(Of String)
			myList.Add("UTF-8")
			myList.Add("Shift_JIS")
			myList.Add("ISO-2022-JP")
			Return myList
		End Get
	End Property

	Private _encoding As String
	Public Property Encoding() As String
		Get
			Return _encoding
		End Get
		Set(ByVal value As String)
			_encoding = value
			OnPropertyChanged("Encoding")
		End Set
	End Property

	Private _userName As String
	Public Property UserName() As String
		Get
			Return _userName
		End Get
		Set(ByVal value As String)
			_userName = value
			OnPropertyChanged("UserName")
		End Set
	End Property

	Private _password As String
	Public Property Password() As String
		Get
			Return _password
		End Get
		Set(ByVal value As String)
			_password = value
			OnPropertyChanged("Password")
		End Set
	End Property

	''' <summary>
	''' This is written as XML boolean text and read back through a Boolean conversion in
	''' Deserialize.
	''' </summary>
	Private _enableSsl As Boolean
	Public Property EnableSsl() As Boolean
		Get
			Return _enableSsl
		End Get
		Set(ByVal value As Boolean)
			_enableSsl = value
			OnPropertyChanged("EnableSsl")
		End Set
	End Property

End Class
