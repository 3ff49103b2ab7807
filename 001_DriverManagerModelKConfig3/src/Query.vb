''' <summary>
''' Holds one query definition: a command, its reply text, a format object, a list of alerts and an
''' array of expected-result slots, each with a command string, a status key and a result operator.
''' The constructors give each of the twenty starting slots empty strings, so later comparisons and
''' copies don't meet null text. The copy constructor runs the parameterless constructor before
''' CopyFrom, so the target array exists before it is written. SameAs and CopyFrom read the other
''' query through its QueryExceptedResult property, whose getter pads short arrays back up to twenty
''' slots.
''' </summary>
Public Class Query
     ''' <summary>
     ''' Shared by every Query instance rather than stored per query, and kept as text.
     ''' </summary>
     Public Shared _polingTime As String = "30"
    Public Shared _timeOut As String = "5"
    Private _queryCommand As String
    Private _queryReply As String
    ''' <summary>
    ''' Declared with upper bound 19, so the array starts with twenty slots, indexed 0 to 19.
    ''' </summary>
    Private _queryExceptedResult(19) As ExceptedResult
    Private _queryFormat As New QueryFormat
    Private _queryName As String
    Public _alerts As New List(Of Alerts)
    Public _queryExpectedResultKdrString As String
    Public _queryGeneralSettingsKdrString As String
    Public _isAlertsEnabled As Boolean = False

    Public _maxLampHour As String = ""

    ''' <summary>
    ''' Names the query "query" and leaves the reply unset, so QueryReply stays Nothing until it is
    ''' assigned.
    ''' </summary>
    Public Sub New()
        _queryName = "query"
        _queryFormat = New QueryFormat
        _queryCommand = ""
        For i As Integer = 0 To _queryExceptedResult.Length - 1
            If (_queryExceptedResult(i)._commandString Is Nothing) Then
                _queryExceptedResult(i)._commandString = String.Empty
            End If
            If (_queryExceptedResult(i)._statusKey Is Nothing) Then
                _queryExceptedResult(i)._statusKey = String.Empty
            End If
            If (_queryExceptedResult(i)._CommandStatus Is Nothing) Then
                _queryExceptedResult(i)._ResultOperator = New ResultOperators
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same slot initialisation as the parameterless constructor, but uses the caller's name.
    ''' </summary>
    Public Sub New(ByVal QueryName As String)
        _queryName = QueryName
        _queryFormat = New QueryFormat
        _queryCommand = ""
        For i As Integer = 0 To _queryExceptedResult.Length - 1
            If (_queryExceptedResult(i)._commandString Is Nothing) Then
                _queryExceptedResult(i)._commandString = String.Empty
            End If
            If (_queryExceptedResult(i)._statusKey Is Nothing) Then
                _queryExceptedResult(i)._statusKey = String.Empty
            End If
            If (_queryExceptedResult(i)._CommandStatus Is Nothing) Then
                _queryExceptedResult(i)._ResultOperator = New ResultOperators
            End If
        Next
    End Sub

    Public Sub New(ByVal _query As Query)
        Me.New()
        CopyFrom(_query)
    End Sub

    ''' <summary>
    ''' Copies the name, command, reply, format, expected results and time interval. The format gets
    ''' a new QueryFormat built from the source, and each result operator gets a new ResultOperators
    ''' holding only the source's operator value, so later edits to the source's format or operators
    ''' don't reach this copy. Alerts, the alert flag, the lamp-hour value and the kdr strings keep
    ''' this instance's values.
    ''' </summary>
    Public Sub CopyFrom(ByVal _query As Query)
        Me._queryName = _query.QueryName
        Me._queryCommand = _query.QueryCommand
        Me._queryReply = _query.QueryReply
        Me._queryFormat = New QueryFormat(_query.QueryFormat)
        Me._queryCommand = _query.QueryCommand
        For i As Integer = 0 To _query.QueryExceptedResult.Length - 1
            Me._queryExceptedResult(i)._commandString = _query.QueryExceptedResult(i)._commandString
            Me._queryExceptedResult(i)._statusKey = _query.QueryExceptedResult(i)._statusKey
            If _query.QueryExceptedResult(i)._ResultOperator Is Nothing Then
                Me._queryExceptedResult(i)._ResultOperator = Nothing
            Else
                Me._queryExceptedResult(i)._ResultOperator = New ResultOperators
                Me._queryExceptedResult(i)._ResultOperator._operator = _query.QueryExceptedResult(i)._ResultOperator._operator
            End If
        Next
        Me.MaxAllowedTimeInterval = _query.MaxAllowedTimeInterval
    End Sub

    ''' <summary>
    ''' Returns the query name, so anything that displays the object as text shows its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _queryName
    End Function

    ''' <summary>
    ''' Stops at the first differing field and returns False; the format comparison is left to
    ''' QueryFormat.SameAs and runs last.
    ''' </summary>
    Public Function SameAs(ByVal _query As Query) As Boolean
        If _queryName <> _query.QueryName Then Return False
        If _queryCommand <> _query.QueryCommand Then Return False
        If _queryReply <> _query.QueryReply Then Return False
        If _queryCommand <> _query.QueryCommand Then Return False
        If Me.MaxAllowedTimeInterval() <> _query.MaxAllowedTimeInterval Then
            Return False
        End If

        ' The property pads a shorter array to 20 slots on both sides.
        For i As Integer = 0 To _query.QueryExceptedResult.Length - 1
            If QueryExceptedResult(i)._commandString <> _query.QueryExceptedResult(i)._commandString Then Return False
            If QueryExceptedResult(i)._statusKey <> _query.QueryExceptedResult(i)._statusKey Then Return False
            If QueryExceptedResult(i)._ResultOperator._operator <> _query.QueryExceptedResult(i)._ResultOperator._operator Then Return False
        Next
        If Not _queryFormat.SameAs(_query.QueryFormat) Then Return False
        Return True
    End Function

    Public Property QueryCommand() As String
        Get
            Return _queryCommand
        End Get
        Set(ByVal Value As String)
            _queryCommand = Value
        End Set
    End Property

    Public Property QueryReply() As String
        Get
            Return _queryReply
        End Get
        Set(ByVal Value As String)
            _queryReply = Value
        End Set
    End Property
    ''' <summary>
    ''' Each read trims the list to its first two alerts; for example, five stored alerts become two
    ''' after RemoveRange(2, 3). Writes through the public _alerts field skip this trim until the
    ''' property is read again.
    ''' </summary>
    Public Property Alerts() As List(Of Alerts)
        Get
            If _alerts.Count > 2 Then
                _alerts.RemoveRange(2, _alerts.Count - 2)
            End If
            Return _alerts
        End Get
        Set(ByVal value As List(Of Alerts))
            _alerts = value
        End Set
    End Property
    ''' <summary>
    ''' The setter accepts an array of any length. On read, an array shorter than twenty is grown to
    ''' twenty with ReDim Preserve; each null string becomes empty and each missing operator becomes
    ''' a new ResultOperators. For example, a five-element array comes back with twenty slots, the
    ''' last fifteen holding empty strings. Arrays of twenty or more are returned unchanged.
    ''' </summary>
    Public Property QueryExceptedResult() As ExceptedResult()
        Get
            If _queryExceptedResult.Length < 20 Then
                ReDim Preserve _queryExceptedResult(19)
                For i As Integer = 0 To _queryExceptedResult.Length - 1
                    If (_queryExceptedResult(i)._commandString Is Nothing) Then
                        _queryExceptedResult(i)._commandString = String.Empty
                    End If
                    If (_queryExceptedResult(i)._statusKey Is Nothing) Then
                        _queryExceptedResult(i)._statusKey = String.Empty
                    End If
                    If (_queryExceptedResult(i)._ResultOperator Is Nothing) Then
                        _queryExceptedResult(i)._ResultOperator = New ResultOperators
                    End If
                Next
            End If
            Return _queryExceptedResult
        End Get
        Set(ByVal Value As ExceptedResult())
            _queryExceptedResult = Value
        End Set
    End Property

    Public Property QueryFormat() As QueryFormat
        Get
            Return _queryFormat
        End Get
        Set(ByVal Value As QueryFormat)
            _queryFormat = Value
        End Set
    End Property

    Public Property QueryName() As String
        Get
            Return _queryName
        End Get
        Set(ByVal Value As String)
            _queryName = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the field directly, so no padding happens here; slots with an empty or null status key
    ''' are skipped, and the rest keep their slot order.
    ''' </summary>
    Public Function GetResultsNames() As List(Of String)
        Dim list As New List(Of String)
        For i As Integer = 0 To _queryExceptedResult.Length - 1
            If Not String.IsNullOrEmpty(_queryExceptedResult(i)._statusKey) Then
                list.Add(_queryExceptedResult(i)._statusKey)
            End If
        Next

        Return list
    End Function

    ''' <summary>
    ''' This property sets or gets the max time interval allowed.
    ''' </summary>
    Public Property MaxAllowedTimeInterval As Integer
End Class
