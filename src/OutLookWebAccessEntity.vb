''' <summary>
''' Carries one display row: a serial number plus separate groups of fields for a calendar item, a
''' contact and a new mail. Each property simply reads or writes its backing field. It is marked
''' serializable so instances, and the list that holds them, can go through .NET serialization.
''' </summary>
<Serializable()> _
Public Class OutLookWebAccessEntity

#Region " Member Variables "

    Private _slno As Integer
    Private _calendarsubject As String
    ''' <summary>
    ''' Calendar start and end times are kept as text, not dates, so their format is whatever the
    ''' setter supplied.
    ''' </summary>
    Private _calendarstarttime As String
    Private _calendarendtime As String
    Private _contactname As String
    Private _contactemail As String
    Private _newmailsubject As String
    Private _newmailfrom As String
    ''' <summary>
    ''' Unlike the calendar times this is a Date, so until it is set it holds the Date default
    ''' rather than Nothing.
    ''' </summary>
    Private _newmaildatereceived As Date

#End Region

#Region " Properties "

    Public Property Slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    ''' <summary>
    ''' The property names spell Calender while the fields spell calendar. Data bindings must use
    ''' the property spelling.
    ''' </summary>
    Public Property CalenderSubject() As String
        Get
            Return _calendarsubject
        End Get
        Set(ByVal Value As String)
            _calendarsubject = Value
        End Set
    End Property

    Public Property CalenderEndTime() As String
        Get
            Return _calendarendtime
        End Get
        Set(ByVal Value As String)
            _calendarendtime = Value
        End Set
    End Property

    Public Property CalenderStartTime() As String
        Get
            Return _calendarstarttime
        End Get
        Set(ByVal Value As String)
            _calendarstarttime = Value
        End Set
    End Property

    Public Property ContactName() As String
        Get
            Return _contactname
        End Get
        Set(ByVal Value As String)
            _contactname = Value
        End Set
    End Property

    Public Property ContactEmail() As String
        Get
            Return _contactemail
        End Get
        Set(ByVal Value As String)
            _contactemail = Value
        End Set
    End Property

    Public Property NewMailSubject() As String
        Get
            Return _newmailsubject
        End Get
        Set(ByVal Value As String)
            _newmailsubject = Value
        End Set
    End Property

    Public Property NewMailFrom() As String
        Get
            Return _newmailfrom
        End Get
        Set(ByVal Value As String)
            _newmailfrom = Value
        End Set
    End Property

    Public Property NewMailDateReceived() As Date
        Get
            Return _newmaildatereceived
        End Get
        Set(ByVal Value As Date)
            _newmaildatereceived = Value
        End Set
    End Property
#End Region


End Class
