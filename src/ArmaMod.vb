''' <summary>
''' Holds a mod's name and whether it is checked, as two plain read-write properties that store any
''' value without checks or change notification.
''' </summary>
Public Class ArmaMod

    Private _Name As String
    Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Private _IsChecked As Boolean
    Property IsChecked() As Boolean
        Get
            Return _IsChecked
        End Get
        Set(value As Boolean)
            _IsChecked = value
        End Set
    End Property

End Class
