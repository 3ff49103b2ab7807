''' <summary>
''' Holds one device status query: its name, command text, reply text, display format, a table of
''' expected results, alerts and a maximum time interval. The constructors and the
''' QueryExceptedResult getter fill empty strings into the expected-result slots, so callers can
''' index them without null checks on those strings. CopyFrom and SameAs cover the same set of
''' fields and leave out the alerts and the alert settings. Polling time and timeout are shared by
''' all queries.
''' </summary>
Public Class Query


    Private _queryCommand As String
    Private _queryReply As String
    ''' <summary>
    ''' Declared with upper bound 19, so it has 20 slots, matching the size the QueryExceptedResult
    ''' getter pads to.
    ''' </summary>
    Private _queryExceptedResult(19) As ExceptedResult
    Private _queryFormat As New QueryFormat
    Private _queryName As String
    ''' <summary>
    ''' A public field, so code using it directly bypasses the two-entry trim done by the Alerts
    ''' getter.
    ''' </summary>
    Public _alerts As New List(Of Alerts)
#Region "Variables"

    Public _queryExpectedResultKdrString As String
    Public _queryGeneralSettingsKdrString As String
    Public _isAlertsEnabled As Boolean = False
    ''' <summary>
    ''' Shared, so setting these on one query changes them for every query.
    ''' </summary>
    Public Shared _polingTime As String = "30"
    Public Shared _timeOut As String = "5"
    Public _maxLampHour As String = ""
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a query named query with an empty command, and fills each slot's command string and
    ''' status key with String.Empty.
    ''' </summary>
    Public Sub New()
        Me._queryName = "query"
        Me._queryFormat = New QueryFormat
        Me._queryCommand = ""
        For i = 0 To Me._queryExceptedResult.Length - 1
            If Me._queryExceptedResult(i)._commandString Is Nothing Then Me._queryExceptedResult(i)._commandString = String.Empty
            If Me._queryExceptedResult(i)._statusKey Is Nothing Then Me._queryExceptedResult(i)._statusKey = String.Empty
            If Me._queryExceptedResult(i)._CommandStatus Is Nothing Then Me._queryExceptedResult(i)._ResultOperator = New ResultOperators
        Next
    End Sub

    Public Sub New(QueryName As String)
        Me._queryName = QueryName
        Me._queryFormat = New QueryFormat
        Me._queryCommand = ""
        For i = 0 To Me._queryExceptedResult.Length - 1
            If Me._queryExceptedResult(i)._commandString Is Nothing Then Me._queryExceptedResult(i)._commandString = String.Empty
            If Me._queryExceptedResult(i)._statusKey Is Nothing Then Me._queryExceptedResult(i)._statusKey = String.Empty
            If Me._queryExceptedResult(i)._CommandStatus Is Nothing Then Me._queryExceptedResult(i)._ResultOperator = New ResultOperators
        Next
    End Sub

    ''' <summary>
    ''' Runs the default constructor first so every slot is initialized before CopyFrom overwrites
    ''' it.
    ''' </summary>
    Public Sub New(_query As Query)
        Me.New
        Me.CopyFrom(_query)
    End Sub

    ''' <summary>
    ''' Copies the name, command, reply, a new QueryFormat built from the source's format, each
    ''' slot's command string, status key and operator, and the time interval. Alerts, the Kdr
    ''' strings, the alert flag and the lamp-hour value are not copied. The loop reads the source
    ''' through its getter, which pads it to at least 20 slots.
    ''' </summary>
    Public Sub CopyFrom(_query As Query)
        Me._queryName = _query.QueryName
        Me._queryCommand = _query.QueryCommand
        Me._queryReply = _query.QueryReply
        Me._queryFormat = New QueryFormat(_query.QueryFormat)
        Me._queryCommand = _query.QueryCommand
        For i = 0 To _query.QueryExceptedResult.Length - 1
            Me._queryExceptedResult(i)._commandString = _query.QueryExceptedResult(i)._commandString
            Me._queryExceptedResult(i)._statusKey = _query.QueryExceptedResult(i)._statusKey
            Me._queryExceptedResult(i)._ResultOperator = _query.QueryExceptedResult(i)._ResultOperator
        Next
        Me.MaxAllowedTimeInterval = _query.MaxAllowedTimeInterval
    End Sub
#End Region

#Region "Methods"

    Public Overrides Function ToString() As String
        Return Me._queryName
    End Function

    ''' <summary>
    ''' Compares the same fields CopyFrom copies, with operators compared by their _operator value
    ''' and the format by QueryFormat.SameAs. Alerts are ignored, and the check stops at the first
    ''' difference.
    ''' </summary>
    Public Function SameAs(_query As Query) As Boolean
        If Not Me._queryName = _query.QueryName Then Return False
        If Not Me._queryCommand = _query.QueryCommand Then Return False
        If Not Me._queryReply = _query.QueryReply Then Return False
        If Not Me._queryCommand = _query.QueryCommand Then Return False
        If Not Me.MaxAllowedTimeInterval = _query.MaxAllowedTimeInterval Then Return False
        For i = 0 To _query.QueryExceptedResult.Length - 1
            If Not Me.QueryExceptedResult(i)._commandString = _query.QueryExceptedResult(i)._commandString Then Return False
            If Not Me.QueryExceptedResult(i)._statusKey = _query.QueryExceptedResult(i)._statusKey Then Return False
            If Not Me.QueryExceptedResult(i)._ResultOperator._operator = _query.QueryExceptedResult(i)._ResultOperator._operator Then Return False
        Next
        If Not Me._queryFormat.SameAs(_query.QueryFormat) Then Return False
        Return True
    End Function

#End Region

#Region "Properties"

    Public Property QueryCommand() As String
        Get
            Return Me._queryCommand
        End Get
        Set(ByVal value As String)
            Me._queryCommand = value
        End Set
    End Property

    Public Property QueryReply() As String
        Get
            Return Me._queryReply
        End Get
        Set(ByVal value As String)
            Me._queryReply = value
        End Set
    End Property

    ''' <summary>
    ''' Reading trims the stored list to its first two entries, so a list of five is cut to two on
    ''' the next read.
    ''' </summary>
    Public Property Alerts() As List(Of Alerts)
        Get
            If Me._alerts.Count > 2 Then
                Me._alerts.RemoveRange(2, Me._alerts.Count - 2)
            End If
            Return Me._alerts
        End Get
        Set(ByVal value As List(Of Alerts))
            Me._alerts = value
        End Set
    End Property

    ''' <summary>
    ''' A shorter array set through the setter is resized to 20 on the next read. The new slots get
    ''' empty strings and a new ResultOperators, so a 5-slot array gains 15 blank ones. Longer
    ''' arrays are returned as they are.
    ''' </summary>
    Public Property QueryExceptedResult() As ExceptedResult()
        Get
            If Me._queryExceptedResult.Length < 20 Then
                Array.Resize(Me._queryExceptedResult, 20)
                For i = 0 To Me._queryExceptedResult.Length - 1
                    If Me._queryExceptedResult(i)._commandString Is Nothing Then Me._queryExceptedResult(i)._commandString = String.Empty
                    If Me._queryExceptedResult(i)._statusKey Is Nothing Then Me._queryExceptedResult(i)._statusKey = String.Empty
                    If Me._queryExceptedResult(i)._ResultOperator Is Nothing Then Me._queryExceptedResult(i)._ResultOperator = New ResultOperators
                Next
            End If
            Return Me._queryExceptedResult
        End Get
        Set(ByVal value As ExceptedResult())
            Me._queryExceptedResult = value
        End Set
    End Property

    Public Property QueryFormat() As QueryFormat
        Get
            Return Me._queryFormat
        End Get
        Set(ByVal value As QueryFormat)
            Me._queryFormat = value
        End Set
    End Property

    Public Property QueryName() As String
        Get
            Return Me._queryName
        End Get
        Set(ByVal value As String)
            Me._queryName = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 0; CopyFrom copies it and SameAs compares it.
    ''' </summary>
    Public Property MaxAllowedTimeInterval As Integer

#End Region

    ''' <summary>
    ''' Returns the non-empty status keys in slot order, duplicates included. It reads the field
    ''' directly, so no padding happens here.
    ''' </summary>
    Public Function GetResultsNames() As List(Of String)
        Dim listOfRes As New List(Of String)
        For i = 0 To Me._queryExceptedResult.Length - 1
            If Not String.IsNullOrEmpty(Me._queryExceptedResult(i)._statusKey) Then
                listOfRes.Add(Me._queryExceptedResult(i)._statusKey)
            End If
        Next
        Return listOfRes
    End Function

End Class
