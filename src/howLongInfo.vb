' Holds the settings of the countdown window: the event's name and target time, the list of
' picture addresses, the picture box size and the page opened on a click. Its public read-write
' properties let XmlSerializer fill an instance from the settings file.
Public Class howLongInfo
    Private m_EventName As String
    Private m_TargetDateTime As DateTime
    ''' <summary>
    ''' Starts as an empty collection, so Pictures.Count reads zero when the file lists no pictures.
    ''' </summary>
    Private m_Pictures As New System.Collections.Specialized.StringCollection
    ''' <summary>
    ''' Defaults of 120 by 90 apply when the settings file gives no size; the width also sets where
    ''' the countdown text starts.
    ''' </summary>
    Private m_ImageWidth As Integer = 120
    Private m_ImageHeight As Integer = 90
    Private m_ImageURL As String = "http://www.bungie.net/Games/Halo2/"

    Public Property EventName() As String
        Get
            Return Me.m_EventName
        End Get
        Set(ByVal Value As String)
            Me.m_EventName = Value
        End Set
    End Property

    Public Property TargetDateTime() As DateTime
        Get
            Return Me.m_TargetDateTime
        End Get
        Set(ByVal Value As DateTime)
            Me.m_TargetDateTime = Value
        End Set
    End Property

    Public Property Pictures() As System.Collections.Specialized.StringCollection
        Get
            Return Me.m_Pictures
        End Get
        Set(ByVal Value As System.Collections.Specialized.StringCollection)
            Me.m_Pictures = Value
        End Set
    End Property

    Public Property ImageHeight() As Integer
        Get
            Return Me.m_ImageHeight
        End Get
        Set(ByVal Value As Integer)
            Me.m_ImageHeight = Value
        End Set
    End Property

    Public Property ImageWidth() As Integer
        Get
            Return Me.m_ImageWidth
        End Get
        Set(ByVal Value As Integer)
            Me.m_ImageWidth = Value
        End Set
    End Property

    Public Property ImageURL() As String
        Get
            Return Me.m_ImageURL
        End Get
        Set(ByVal Value As String)
            Me.m_ImageURL = Value
        End Set
    End Property
End Class
