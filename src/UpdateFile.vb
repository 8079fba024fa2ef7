''' <summary>
''' One file of an update list: its path below the list's base URL, lower-case md5 and size in bytes.
''' </summary>
Public Class UpdateFile

    Private _v_filename As String
    Property v_filename() As String
        Get
            Return _v_filename
        End Get
        Set(value As String)
            _v_filename = value
        End Set
    End Property

    Private _v_hash As String
    Property v_hash() As String
        Get
            Return _v_hash
        End Get
        Set(value As String)
            _v_hash = value
        End Set
    End Property

    Private _v_size As Long
    Property v_size() As Long
        Get
            Return _v_size
        End Get
        Set(value As Long)
            _v_size = value
        End Set
    End Property

End Class
