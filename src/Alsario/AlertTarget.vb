''' <summary>
''' Holds data objects that tell listeners when they change. AlertTarget carries five on/off flags
''' for how an alert is delivered, and Keyword adds four text fields to those flags.
''' AlertWindowDataContext carries a title, content, two footer texts, an icon and links, and
''' LiveProgram carries one programme's details. Every setter except LiveProgram.HasFullContent
''' stores the value and then passes the property's own name to the inherited OnPropertyChanged. No
''' setter checks for an unchanged value, so assigning the same value again still notifies. String
''' fields start as "" and object fields start as Nothing.
''' </summary>
Public MustInherit Class AlertTarget
    Inherits SerializableClass

#Region " Properties "

    Public Property AlertByWindow() As Boolean
        Get
            Return Me._alertByWindow
        End Get
        Set(ByVal value As Boolean)
            Me._alertByWindow = value
            ' The compiler does not check this name string, so renaming the property means
            ' changing the string as well. Otherwise listeners are told of a name that no longer
            ' exists.
            OnPropertyChanged("AlertByWindow")
        End Set
    End Property
    ''' <summary>
    ''' All five flags default to False, so a new target has no delivery way switched on until a
    ''' caller sets one.
    ''' </summary>
    Private _alertByWindow As Boolean

    Public Property AlertByBalloon() As Boolean
        Get
            Return Me._alertByBalloon
        End Get
        Set(ByVal value As Boolean)
            Me._alertByBalloon = value
            OnPropertyChanged("AlertByBalloon")
        End Set
    End Property

    Private _alertByBalloon As Boolean

    Public Property AlertByBrowser() As Boolean
        Get
            Return Me._alertByBrowser
        End Get
        Set(ByVal value As Boolean)
            Me._alertByBrowser = value

            OnPropertyChanged("AlertByBrowser")
        End Set
    End Property

    Private _alertByBrowser As Boolean

    Public Property AlertByMail() As Boolean
        Get
            Return Me._alertByMail
        End Get
        Set(ByVal value As Boolean)
            Me._alertByMail = value

            OnPropertyChanged("AlertByMail")
        End Set
    End Property

    Private _alertByMail As Boolean


    Public Property AlertBySound() As Boolean
        Get
            Return Me._alertBySound
        End Get
        Set(ByVal value As Boolean)
            Me._alertBySound = value

            OnPropertyChanged("AlertBySound")
        End Set
    End Property

    Private _alertBySound As Boolean

#End Region

End Class

''' <summary>
''' Derives from NotifyPropertyChangedBase rather than AlertTarget, so it carries no delivery flags,
''' only what is to be shown.
''' </summary>
Public Class AlertWindowDataContext
    Inherits NotifyPropertyChangedBase

#Region " Properties "

    Public Property Title() As String
        Get
            Return Me._title
        End Get
        Set(ByVal value As String)
            Me._title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    ''' <summary>
    ''' Starts as "" so readers get empty text, not Nothing, before the first set. A later
    ''' assignment of Nothing is still stored as given.
    ''' </summary>
    Private _title As String = ""

    Public Property Content() As String
        Get
            Return Me._content
        End Get
        Set(ByVal value As String)
            Me._content = value
            OnPropertyChanged("Content")
        End Set
    End Property
    Private _content As String = ""

    Public Property FooterLeft() As String
        Get
            Return Me._footerLeft
        End Get
        Set(ByVal value As String)
            Me._footerLeft = value
            OnPropertyChanged("FooterLeft")
        End Set
    End Property
    Private _footerLeft As String = ""

    Public Property FooterRight() As String
        Get
            Return Me._footerRight
        End Get
        Set(ByVal value As String)
            Me._footerRight = value
            OnPropertyChanged("FooterRight")
        End Set
    End Property
    Private _footerRight As String = ""

    ''' <summary>
    ''' Icon and IconUri are separate fields. Setting one neither changes nor notifies the other, so
    ''' a caller that fills both must keep them in step.
    ''' </summary>
    Public Property Icon() As System.Windows.Media.Imaging.BitmapImage
        Get
            Return Me._icon
        End Get
        Set(ByVal value As System.Windows.Media.Imaging.BitmapImage)
            Me._icon = value
            OnPropertyChanged("Icon")
        End Set
    End Property
    Private _icon As System.Windows.Media.Imaging.BitmapImage

    Public Property IconUri() As System.Uri
        Get
            Return Me._iconUri
        End Get
        Set(ByVal value As System.Uri)
            Me._iconUri = value
            OnPropertyChanged("IconUri")
        End Set
    End Property
    Private _iconUri As System.Uri

    Public Property Uri() As System.Uri
        Get
            Return Me._uri
        End Get
        Set(ByVal value As System.Uri)
            Me._uri = value
            OnPropertyChanged("Uri")
        End Set
    End Property
    ''' <summary>
    ''' Like the icon fields, Uri starts as Nothing until a caller assigns it.
    ''' </summary>
    Private _uri As System.Uri

#End Region

End Class

''' <summary>
''' Station here is a plain String, while LiveProgram.Station holds a Station object. Relating a
''' keyword to a programme therefore goes through that object's Id or Name, not the object itself.
''' </summary>
Public Class Keyword
    Inherits AlertTarget

#Region " Properties "

    Public Property Title() As String
        Get
            Return Me._title
        End Get
        Set(ByVal value As String)
            Me._title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    Private _title As String = ""

    Public Property Station() As String
        Get
            Return Me._station
        End Get
        Set(ByVal value As String)
            Me._station = value
            OnPropertyChanged("Station")
        End Set
    End Property
    Private _station As String = ""

    Public Property Content() As String
        Get
            Return Me._content
        End Get
        Set(ByVal value As String)
            Me._content = value
            OnPropertyChanged("Content")
        End Set
    End Property
    Private _content As String = ""

    Public Property Caster() As String
        Get
            Return Me._caster
        End Get
        Set(ByVal value As String)
            Me._caster = value
            OnPropertyChanged("Caster")
        End Set
    End Property
    Private _caster As String = ""

#End Region


End Class

#Region " Public Classes "

Public Class LiveProgram
    Inherits NotifyPropertyChangedBase
#Region " Public Properties "

    Public Property Id() As String
        Get
            Return Me._id
        End Get
        Set(ByVal value As String)
            Me._id = value
            OnPropertyChanged("Id")
        End Set
    End Property
    ''' <summary>
    ''' Id starts as "" and is the only input besides the setting that the Uri property reads.
    ''' </summary>
    Private _id As String = ""

    Public Property IsAlerted() As Boolean
        Get
            Return Me._isAlerted
        End Get
        Set(ByVal value As Boolean)
            Me._isAlerted = value
            OnPropertyChanged("IsAlerted")
        End Set
    End Property
    ''' <summary>
    ''' Starts False and is never set by this class itself, so whatever marks a programme as alerted
    ''' must assign it.
    ''' </summary>
    Private _isAlerted As Boolean

    Public Property Caster() As String
        Get
            Return Me._caster
        End Get
        Set(ByVal value As String)
            Me._caster = value
            OnPropertyChanged("Caster")
        End Set
    End Property
    Private _caster As String = ""

    Public Property Station() As Station
        Get
            Return Me._station
        End Get
        Set(ByVal value As Station)
            Me._station = value
            OnPropertyChanged("Station")
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing, so code reading Station.Id or Station.Type on a programme built by hand
    ''' must check for Nothing first.
    ''' </summary>
    Private _station As Station

    Public Property Title() As String
        Get
            Return Me._title
        End Get
        Set(ByVal value As String)
            Me._title = value
            OnPropertyChanged("Title")
        End Set
    End Property
    Private _title As String = ""

    Public Property Content() As String
        Get
            Return Me._content
        End Get
        Set(ByVal value As String)
            Me._content = value
            OnPropertyChanged("Content")
        End Set
    End Property
    Private _content As String = ""

    ''' <summary>
    ''' This setter stores the flag without calling OnPropertyChanged, so listeners are not told
    ''' when it changes.
    ''' </summary>
    Public Property HasFullContent() As Boolean
        Get
            Return Me._hasFullContent
        End Get
        Set(ByVal value As Boolean)
            Me._hasFullContent = value
        End Set
    End Property
    Private _hasFullContent As Boolean

    ''' <summary>
    ''' Rebuilt on every read from the setting and the current Id, with no backing field. With Id
    ''' "lv5", each {0} in the format becomes "lv5". System.Uri throws UriFormatException when the
    ''' formatted text is not a valid absolute URI. Changing Id raises only "Id" and never "Uri", so
    ''' listeners must re-read this themselves.
    ''' </summary>
    Public ReadOnly Property Uri() As System.Uri
        Get
            Return New System.Uri( _
                String.Format(My.Settings.LiveProgramUriFormat, Me.Id))
        End Get
    End Property

    Public Property StartDateTime() As DateTime
        Get
            Return Me._startDateTime
        End Get
        Set(ByVal value As DateTime)
            Me._startDateTime = value
            OnPropertyChanged("StartDateTime")
        End Set
    End Property
    ''' <summary>
    ''' Holds the default DateTime value until assigned, so an unset start time sorts before any
    ''' real one.
    ''' </summary>
    Private _startDateTime As DateTime

    Public Property VisitorCount() As Integer
        Get
            Return Me._visitorCount
        End Get
        Set(ByVal value As Integer)
            Me._visitorCount = value
            OnPropertyChanged("VisitorCount")
        End Set
    End Property
    ''' <summary>
    ''' Takes any Integer, negatives included, since the setter does no range check. The same holds
    ''' for CommentCount.
    ''' </summary>
    Private _visitorCount As Integer

    Public Property CommentCount() As Integer
        Get
            Return Me._commentCount
        End Get
        Set(ByVal value As Integer)
            Me._commentCount = value
            OnPropertyChanged("CommentCount")
        End Set
    End Property
    Private _commentCount As Integer

    Public Property IsMemberOnly() As Boolean
        Get
            Return Me._isMemberOnly
        End Get
        Set(ByVal value As Boolean)
            Me._isMemberOnly = value
            OnPropertyChanged("IsMemberOnly")
        End Set
    End Property
    Private _isMemberOnly As Boolean


    Public Property CrawlDateTime() As DateTime
        Get
            Return Me._crawlDateTime
        End Get
        Set(ByVal value As DateTime)
            Me._crawlDateTime = value
            OnPropertyChanged("CrawlDateTime")
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from StartDateTime, so the time a programme was seen can differ from when it
    ''' began.
    ''' </summary>
    Private _crawlDateTime As DateTime

    Public Property Category() As String
        Get
            Return Me._category
        End Get
        Set(ByVal value As String)
            Me._category = value
            OnPropertyChanged("Category")
        End Set
    End Property
    ''' <summary>
    ''' Starts as "", so a programme with no category reads as empty text rather than Nothing.
    ''' </summary>
    Private _category As String = ""


    Public Property IsFace() As Boolean
        Get
            Return Me._isFace
        End Get
        Set(ByVal value As Boolean)
            Me._isFace = value
            OnPropertyChanged("IsFace")
        End Set
    End Property
    ''' <summary>
    ''' Starts False. It is an independent flag, so setting Category does not change it.
    ''' </summary>
    Private _isFace As Boolean

#End Region

End Class

#End Region
