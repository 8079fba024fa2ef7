''' <summary>
''' An update list as data.php sends it; v_version of the mission list is the newest launcher version.
''' </summary>
Public Class UpdateData

    Private _v_version As String
    Property v_version() As String
        Get
            Return _v_version
        End Get
        Set(value As String)
            _v_version = value
        End Set
    End Property

    Private _v_files As List(Of UpdateFile)
    Property v_files() As List(Of UpdateFile)
        Get
            Return _v_files
        End Get
        Set(value As List(Of UpdateFile))
            _v_files = value
        End Set
    End Property

End Class
