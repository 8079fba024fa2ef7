''' <summary>
''' Holds one route as plain data: a name, a legality flag, a current prize and a list of
''' FarmPosition entries. Each property reads and writes its backing field without any checks.
''' </summary>
Public Class Farmroute

    Private _RouteName As String
    Property RouteName() As String
        Get
            Return _RouteName
        End Get
        Set(value As String)
            _RouteName = value
        End Set
    End Property


    Private _IsLegal As Boolean
    Property IsLegal() As Boolean
        Get
            Return _IsLegal
        End Get
        Set(value As Boolean)
            _IsLegal = value
        End Set
    End Property

    Private _CurrentPrize As Integer
    Property CurrentPrize() As Integer
        Get
            Return _CurrentPrize
        End Get
        Set(value As Integer)
            _CurrentPrize = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing until assigned, so code reading Positions must handle a missing list.
    ''' </summary>
    Private _Positions As List(Of FarmPosition)
    Property Positions() As List(Of FarmPosition)
        Get
            Return _Positions
        End Get
        Set(value As List(Of FarmPosition))
            _Positions = value
        End Set
    End Property

End Class
