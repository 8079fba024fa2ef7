''' <summary>
''' A stop of a farm route, in map units from 0 to 307.
''' </summary>
Public Class FarmPosition

    ''' <summary>
    ''' Horizontal coordinate of the stop; the setter stores any Double without clamping, so the 0
    ''' to 307 range is not enforced here.
    ''' </summary>
    Private _X As Double
    Property X() As Double
        Get
            Return _X
        End Get
        Set(value As Double)
            _X = value
        End Set
    End Property

    ''' <summary>
    ''' Vertical coordinate, stored unchecked like X.
    ''' </summary>
    Private _Y As Double
    Property Y() As Double
        Get
            Return _Y
        End Get
        Set(value As Double)
            _Y = value
        End Set
    End Property

    ''' <summary>
    ''' Label of the stop; Nothing until assigned.
    ''' </summary>
    Private _PositionName As String
    Property PositionName() As String
        Get
            Return _PositionName
        End Get
        Set(value As String)
            _PositionName = value
        End Set
    End Property

End Class
