' Reads and writes the operationPhase attribute of FDT XML as a flag enum. ReadXML parses a string
' into a document and passes its root to ReadFromNode, which reads the attribute as mandatory and
' decodes it with DecodeOperationPhase. Unknown text decodes to dopNotSupported, and
' EncodeOperationPhase maps values back to the four phase names or to notSupported.
Option Strict On

Imports System.Diagnostics.CodeAnalysis
Imports System.Xml

<SuppressMessage("Microsoft.Design", "CA1008")> _
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTOperationPhase

    ''' <summary>
    ''' The values are single bits, so phases can be combined into filters. dopUndefined (0) is no
    ''' bit at all.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Enum RTDtmOperationPhase

        dopUndefined = 0
        dopNotSupported = &H1
        dopEngineering = &H2
        dopCommissioning = &H4
        dopRuntime = &H8
        dopService = &H10
        
        ''' <summary>
        ''' Combines the four phase bits and leaves out dopNotSupported (&amp;H1).
        ''' </summary>
        dopFilterAll = dopEngineering Or dopCommissioning Or dopRuntime Or dopService    ' 0x1f

    End Enum

    '------------------------------------------------------------------------------
    '   Members
    '------------------------------------------------------------------------------

    Public OperationPhase As RTDtmOperationPhase

    '------------------------------------------------------------------------------
    '   Public methodes
    '------------------------------------------------------------------------------

    Public Sub New()
        ' A new object reports dopNotSupported until a phase is read.
        OperationPhase = RTDtmOperationPhase.dopNotSupported
    End Sub

    ''' <summary>
    ''' Returns True whenever the attribute is present, even if its text is unknown and decodes to
    ''' dopNotSupported. When the attribute is absent, it returns False and leaves OperationPhase
    ''' unchanged. bMandatory is passed on to ReadAttribute.
    ''' </summary>
    Public Function ReadFromNode(ByVal aNode As XmlNode, ByVal RTContext As CRTContext, _
                                 Optional ByVal bMandatory As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Dim attribValue As String = RTContext.XmlHelpers.ReadAttribute("operationPhase", _
                                                                            aNode, _
                                                                            "x-schema:FDTOperationPhaseSchema.xml", _
                                                                            bMandatory)

        If attribValue IsNot Nothing Then
            OperationPhase = DecodeOperationPhase(attribValue)
            bSuccess = True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Matching is exact and case sensitive. For example, "Runtime" or Nothing both give
    ''' dopNotSupported.
    ''' </summary>
    Public Shared Function DecodeOperationPhase(ByVal opPhase As String) As RTDtmOperationPhase

        If opPhase IsNot Nothing Then
            Select Case opPhase
                Case "engineering"
                    Return RTDtmOperationPhase.dopEngineering
                Case "commissioning"
                    Return RTDtmOperationPhase.dopCommissioning
                Case "runtime"
                    Return RTDtmOperationPhase.dopRuntime
                Case "service"
                    Return RTDtmOperationPhase.dopService
            End Select
        End If

        Return RTDtmOperationPhase.dopNotSupported
    End Function

    ''' <summary>
    ''' Only the four single phase values have names. dopUndefined, dopFilterAll or any combined
    ''' flags all encode as "notSupported", so only those four values come back unchanged from
    ''' Encode then Decode.
    ''' </summary>
    Public Shared Function EncodeOperationPhase(ByVal opPhase As RTDtmOperationPhase) As String

        Select Case opPhase
            Case RTDtmOperationPhase.dopEngineering
                Return "engineering"
            Case RTDtmOperationPhase.dopCommissioning
                Return "commissioning"
            Case RTDtmOperationPhase.dopRuntime
                Return "runtime"
            Case RTDtmOperationPhase.dopService
                Return "service"
            Case Else
                Return "notSupported"
        End Select
    End Function

    ' Create Node from xml document and read operation phase from this node
    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim bSuccess As Boolean = False

        ' ReadXML passes bMandatory as True. Only ApplicationException is caught and logged with
        ' the type name; other exceptions pass to the caller.
        Try
            With RTContext.XmlHelpers
                Dim xmlDoc As XmlDocument = .CreateDocFromXML(xmlString, False)
                bSuccess = ReadFromNode(xmlDoc.DocumentElement, RTContext, True)
            End With
        Catch ae As ApplicationException
            bSuccess = False
            RTContext.LogErrorMessage( _
                                Me.GetType.FullName & ": " & _
                                RTContext.GetRuntimeDictionaryMessage("xml_read_error") & _
                                Environment.NewLine & Environment.NewLine & _
                                ae.Message)
        End Try

        Return bSuccess
    End Function

End Class
