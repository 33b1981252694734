''' <summary>
''' Mutable holder for five integers: minimum, maximum, page size, position and track position. Each
''' property reads and writes its own field, and neither constructor nor any setter checks the
''' values against each other. Nothing keeps Position or TrackPosition inside Minimum..Maximum, or
''' PageSize non-negative; any such rule rests with the code that fills or reads an instance. The
''' class is NotInheritable, so the property behaviour cannot be changed by a subclass.
''' </summary>
Public NotInheritable Class ScrollBarInfo

#Region "Constructors"

    ''' <summary>
    ''' Leaves all five values at zero so they can be set one by one through the properties.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Assigns each argument to its field as given, without reordering or clamping; for example, a
    ''' minimum of 10 and a maximum of 5 are stored unchanged.
    ''' </summary>
    Public Sub New(ByVal minimum As Integer, ByVal maximum As Integer, ByVal pageSize As Integer, ByVal position As Integer, ByVal trackPosition As Integer)
        Me._minimum = minimum
        Me._maximum = maximum
        Me._pageSize = pageSize
        Me._position = position
        Me._trackPosition = trackPosition
    End Sub

#End Region

    Private _maximum As Integer
    Private _minimum As Integer
    Private _pageSize As Integer
    Private _position As Integer
    Private _trackPosition As Integer

#Region "Public Properties"

    Public Property Maximum() As Integer
        Get
            Return _maximum
        End Get
        Set(ByVal value As Integer)
            _maximum = Value
        End Set
    End Property


    Public Property Minimum() As Integer
        Get
            Return _minimum
        End Get
        Set(ByVal value As Integer)
            _minimum = Value
        End Set
    End Property


    Public Property PageSize() As Integer
        Get
            Return _pageSize
        End Get
        Set(ByVal value As Integer)
            _pageSize = Value
        End Set
    End Property


    Public Property Position() As Integer
        Get
            Return _position
        End Get
        Set(ByVal value As Integer)
            _position = Value
        End Set
    End Property


    Public Property TrackPosition() As Integer
        Get
            Return _trackPosition
        End Get
        Set(ByVal value As Integer)
            _trackPosition = Value
        End Set
    End Property

#End Region

End Class
