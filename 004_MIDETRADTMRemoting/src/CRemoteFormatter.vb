''' <summary>
''' Base for formatters that carry a remote call in a CMessageStream under "$"-prefixed keys. Format
''' stamps the stream with the formatter's full type name and the caller's type, then returns that
''' same stream. Parse accepts a received stream only if its "$Formatter" entry names exactly this
''' formatter type, and then adopts it as the current stream. Subclasses supply ProcessRequest and
''' ProcessResponse for the proxy and stub sides, which run between Parse and Format. The shared
''' helpers build indexed keys for statements and arguments.
''' </summary>
Public MustInherit Class CRemoteFormatter

#Region "Constant Values for the $-Items in the CMessageStream Object"
    Public Const FORMATTER As String = "$Formatter"
    Public Const FORMATTERARGS As String = "$FormatterArgs"
    Public Const DATATYPE As String = "$DataType"
    Public Const METHOD As String = "$Method"
    Public Const STMNTCOUNT As String = "$StmntCount"
    Public Const STATEMENT As String = "$Statement"
    Public Const ARGCOUNT As String = "$ArgCount"
    Public Const ARGUMENT As String = "$Arg"
#End Region ' Constant Values for the $-Items in the CMessageStream Object

#Region "Private Members"
    ''' <summary>
    ''' Shared by Format, Parse and the subclasses' Process calls. Parse replaces it with the
    ''' received stream, so a later Format writes into that stream.
    ''' </summary>
    Protected m_MessageStream As CMessageStream = Nothing
#End Region ' Private Members

#Region "Constructor and Destructor"
    Protected Sub New(ByVal aMessageStream As CMessageStream)
        m_MessageStream = aMessageStream
    End Sub
#End Region ' Constructor and Destructor

#Region "Some Helper Functions for the Derived Classes"
    Public Shared Function StatementId(ByVal anCmdItemId As Integer) As String
        ' For example, StatementId(3) gives "$Statement3".
        Return STATEMENT & anCmdItemId.ToString
    End Function
    Public Shared Function ArgumentCountId(ByVal anStatementId As Integer, ByVal anCount As Integer) As String
        ' For example, ArgumentCountId(2, 5) gives "$ArgCount2".
        Return ARGCOUNT & anStatementId.ToString
    End Function
    Public Shared Function ArgumentId(ByVal anStatementId As Integer, ByVal anArgId As Integer) As String
        ' The semicolon keeps ids apart: ArgumentId(1, 12) gives "$Arg1;12" and ArgumentId(11, 2)
        ' gives "$Arg11;2". The one-argument overload gives "$Arg12" for 12.
        Return ARGUMENT & anStatementId.ToString & ";" & anArgId.ToString
    End Function
    Public Shared Function ArgumentId(ByVal anArgId As Integer) As String
        Return ARGUMENT & anArgId.ToString
    End Function
    Public Function Add(ByVal astrKey As String, ByVal aValue As Object) As Boolean
        Return m_MessageStream.Add(astrKey, aValue)
    End Function
#End Region ' Some Helper Functions for the Derived Classes

#Region "User Defined 'MustOverride' Functions simulated by an Overridable generic Function"
    Public MustOverride Function ProcessRequest(ByVal aProxy As CRemoteProxy) As Boolean
    Public MustOverride Function ProcessRequest(ByVal aStub As CRemoteStub) As Boolean
    Public MustOverride Function ProcessResponse(ByVal aProxy As CRemoteProxy) As Boolean
    Public MustOverride Function ProcessResponse(ByVal aStub As CRemoteStub) As Boolean

    Public Overridable Function Format(ByVal aProxy As CRemoteProxy) As CMessageStream
        ' The full type name written here is the string that Parse and CreateFormatterFromStream
        ' compare against.
        m_MessageStream.Add(FORMATTER, Me.GetType.ToString)
        m_MessageStream.Add(DATATYPE, aProxy.GetType.ToString)
        Return m_MessageStream
    End Function
    Public Overridable Function Parse(ByVal aProxy As CRemoteProxy, ByVal aMessageStream As CMessageStream) As Boolean
        Dim strFormatter As String = aMessageStream.StringItem(FORMATTER)
        ' The comparison is an exact string match, so a subclass of this formatter is rejected. A
        ' non-String entry reads as an empty string through StringItem and also fails.
        If strFormatter <> Me.GetType.ToString Then Return False
        m_MessageStream = aMessageStream
        Return True
    End Function
    Public Overridable Function Format(ByVal aStub As CRemoteStub) As CMessageStream
        m_MessageStream.Add(FORMATTER, Me.GetType.ToString)
        m_MessageStream.Add(DATATYPE, aStub.GetType.ToString)
        Return m_MessageStream
    End Function
    Public Overridable Function Parse(ByVal aStub As CRemoteStub, ByVal aMessageStream As CMessageStream) As Boolean
        Dim strFormatter As String = aMessageStream.StringItem(FORMATTER)
        If strFormatter <> Me.GetType.ToString Then Return False
        m_MessageStream = aMessageStream
        Return True
    End Function
#End Region ' User Defined 'MustOverride' Functions simulated by an Overridable generic Function

End Class
