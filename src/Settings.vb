''' <summary>
''' The launcher's choices, kept in Documents\Arma 3\MelviLiaSettings.json.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' A Long because SteamID64 values such as 76561198000000001 exceed Integer's range; 0 until
    ''' set.
    ''' </summary>
    Private _SteamID As Long
    Property SteamID() As Long
        Get
            Return _SteamID
        End Get
        Set(value As Long)
            _SteamID = value
        End Set
    End Property

    ''' <summary>
    ''' This and the other three Boolean choices are False on a freshly constructed Settings.
    ''' </summary>
    Private _HugePages As Boolean
    Property HugePages() As Boolean
        Get
            Return _HugePages
        End Get
        Set(value As Boolean)
            _HugePages = value
        End Set
    End Property

    Private _NoPause As Boolean
    Property NoPause() As Boolean
        Get
            Return _NoPause
        End Get
        Set(value As Boolean)
            _NoPause = value
        End Set
    End Property

    Private _Window As Boolean
    Property Window() As Boolean
        Get
            Return _Window
        End Get
        Set(value As Boolean)
            _Window = value
        End Set
    End Property

    Private _StayOpen As Boolean
    Property StayOpen() As Boolean
        Get
            Return _StayOpen
        End Get
        Set(value As Boolean)
            _StayOpen = value
        End Set
    End Property

    ''' <summary>
    ''' ProfileName and OtherOptions start as Nothing, not as empty strings, until they are assigned
    ''' or deserialized.
    ''' </summary>
    Private _ProfileName As String
    Property ProfileName() As String
        Get
            Return _ProfileName
        End Get
        Set(value As String)
            _ProfileName = value
        End Set
    End Property

    Private _OtherOptions As String
    Property OtherOptions() As String
        Get
            Return _OtherOptions
        End Get
        Set(value As String)
            _OtherOptions = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list, so a new Settings can be enumerated without a null check; the
    ''' setter stores the given reference itself, including Nothing, not a copy.
    ''' </summary>
    Private _ActivatedMods As New List(Of String)
    Property ActivatedMods() As List(Of String)
        Get
            Return _ActivatedMods
        End Get
        Set(value As List(Of String))
            _ActivatedMods = value
        End Set
    End Property

End Class
