''' <summary>
''' Holds one physical disk row parsed from the tw_cli report. Main fills Name, Status, Unit and
''' SerialNumber from whitespace-separated columns 0, 1, 2 and 6, then reads them back to build the
''' status text. The serial number is shown only for disks whose status is not OK.
''' </summary>
Class PhyDisk
    Private _name, _serial, _unit, _status As String

    Public Property Name() As String
        Set(ByVal value As String)
            _name = value
        End Set
        Get
            Return _name
        End Get
    End Property

    Public Property SerialNumber() As String
        Set(ByVal value As String)
            _serial = value
        End Set
        Get
            Return _serial
        End Get
    End Property

    Public Property Unit() As String
        Set(ByVal value As String)
            _unit = value
        End Set
        Get
            Return _unit
        End Get
    End Property

    Public Property Status() As String
        Set(ByVal value As String)
            _status = value
        End Set
        Get
            Return _status
        End Get
    End Property
End Class
