''' <summary>
''' Holds one controller's summary. The unit counts come from Int32.Parse, and FailedUnits above
''' zero makes the check CRITICAL.
''' </summary>
Class Controler
    ''' <summary>
    ''' Backing fields for the properties below; both strings stay Nothing until their setters run.
    ''' </summary>
    Private _model, _memory As String
    ''' <summary>
    ''' These Integer counts start at 0, so a count that was never set reads as zero.
    ''' </summary>
    Private _units, _optUnits, _failUnits As Integer

    Public Property Model() As String
        Set(ByVal value As String)
            _model = value
        End Set

        Get
            Return _model
        End Get
    End Property

    Public Property Memory() As String
        Set(ByVal value As String)
            _memory = value
        End Set

        Get
            Return _memory
        End Get
    End Property

    Public Property NumOfUnits() As Integer
        Set(ByVal value As Integer)
            ' Stores any Integer as given, including negative values; nothing here ties it to
            ' OptUnits or FailedUnits.
            _units = value
        End Set

        Get
            Return _units
        End Get
    End Property

    Public Property OptUnits() As Integer
        Set(ByVal value As Integer)
            _optUnits = value
        End Set

        Get
            Return _optUnits
        End Get
    End Property

    Public Property FailedUnits() As Integer
        Set(ByVal value As Integer)
            ' Assigned as given, with no bound checked against NumOfUnits.
            _failUnits = value
        End Set

        Get
            Return _failUnits
        End Get
    End Property

End Class
