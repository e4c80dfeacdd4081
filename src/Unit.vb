''' <summary>
''' Holds one RAID unit row from the tw_cli report, filled by Main from the first three columns of a
''' line starting with u and a digit. Each field reads notSet until Main assigns it.
''' </summary>
Class Unit
    Private _name As String = "notSet"
    Private _RAID_Level As String = "notSet"
    Private _status As String = "notSet"

    Property Name() As String
        Set(ByVal value As String)
            _name = value
        End Set
        Get
            Return _name
        End Get
    End Property

    Property RAID_Level() As String
        Set(ByVal value As String)
            _RAID_Level = value
        End Set
        Get
            Return _RAID_Level
        End Get
    End Property

    Property Status() As String
        Set(ByVal value As String)
            _status = value
        End Set
        Get
            Return _status
        End Get
    End Property
End Class
