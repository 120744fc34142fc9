' Represents one function call requested of a DTM, made of an application identifier, a function
' id and an operation phase, and converts it to and from XML. The application identifier is a
' flags-style enumeration, mapped to and from fdt-prefixed names by DecodeApplicationID and
' EncodeApplicationID. Helper functions classify identifiers and fold derived ones back onto base
' FDT 1.2 identifiers. CreateXML fills the "FunctionCall" instance form, while ReadXML parses an
' FDTFunctionCall element and relies on CRTOperationPhase for the phase. Both log an
' ApplicationException through CRTContext and report failure instead of rethrowing it.
Imports FDT121 = Jigfdt.fdt100


<System.Runtime.InteropServices.ComVisible(False)> Public Class CRTFunctionCall

#Region "Enumerations & Constants"

    ''' <summary>
    ''' Each base member is a distinct power of two from 1 to 2048, and the derived members continue
    ''' upward by shifting: faiIdentify = 64&lt;&lt;6 = 4096, faiCalibration = 2048&lt;&lt;2 = 8192,
    ''' faiMainOperation = 8&lt;&lt;11 = 16384, faiNetworkManagement = 64&lt;&lt;9 = 32768. The
    ''' sixteen bits are all distinct, so faiAll ORs them into 65535.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum RTFdtApplicationId
        ' Summary:
        '     No application identifier specified.
        faiNone = 0
        '
        ' Summary:
        '     An Adjustment ApplicationInterface is requested.
        faiAdjustSetValue = 1
        '
        ' Summary:
        '     An Asset ApplicationInterface is requested.
        faiAssetManagement = 2
        '
        ' Summary:
        '     An AuditTrail ApplicationInterface is requested.
        faiAuditTrail = 4
        '
        ' Summary:
        '     A Configuration ApplicationInterface is requested.
        faiConfiguration = 8
        '
        ' Summary:
        '     A Diagnosis ApplicationInterface is requested.
        faiDiagnosis = 16
        '
        ' Summary:
        '     A Force ApplicationInterface is requested.
        faiForce = 32
        '
        ' Summary:
        '     A Management ApplicationInterface is requested.
        faiManagement = 64
        '
        ' Summary:
        '     An Observe ApplicationInterface is requested.
        faiObserve = 128
        '
        ' Summary:
        '     An OfflineCompare ApplicationInterface is requested.
        faiOfflineCompare = 256
        '
        ' Summary:
        '     An OfflineParameterize ApplicationInterface is requested.
        faiOfflineParameterize = 512
        '
        ' Summary:
        '     An OnlineCompare ApplicationInterface is requested.
        faiOnlineCompare = 1024
        '
        ' Summary:
        '     An OnlineParameterize ApplicationInterface is requested.
        faiOnlineParameterize = 2048
        ' DTM Objekt abgeleitet
        faiIdentify = faiManagement << 6
        ' DTM Objekt abgeleitet
        faiCalibration = faiOnlineParameterize << 2
        ' IFdtDTM abgeleitet
        faiMainOperation = faiConfiguration << 11
        ' DTM ?
        faiNetworkManagement = faiManagement << 9
        '
        ' Summary:
        '     All ApplicationInterface is requested.
        faiAll = faiOnlineCompare Or faiOnlineParameterize Or faiOfflineCompare Or faiOfflineParameterize Or faiObserve Or _
        faiManagement Or faiForce Or faiDiagnosis Or faiConfiguration Or faiAuditTrail Or faiAssetManagement Or faiAdjustSetValue Or faiNetworkManagement Or _
        faiIdentify Or faiCalibration Or faiMainOperation
        ' ENDE
    End Enum


#End Region

#Region "Properties & Memberfields"

    ''' <summary>
    ''' Stays faiNone until set or read; EncodeApplicationID gives Nothing for it, which makes
    ''' CreateXML skip filling the ApplicationId element.
    ''' </summary>
    Public ApplicationID As RTFdtApplicationId = RTFdtApplicationId.faiNone
    Public FunctionId As Integer
    Public OperationPhase As CRTOperationPhase.RTDtmOperationPhase

#End Region
#Region "Public Functions"

    '''-----------------------------------------------------------------------------
    ''' <param name="aAppId">string as </param>
    '''-----------------------------------------------------------------------------
    Public Shared Function DecodeApplicationID(ByVal aAppId As String) As CRTFunctionCall.RTFdtApplicationId

        ' Nothing and any name not listed map to faiNone, so callers cannot tell an absent
        ' identifier from an unknown one.
        If aAppId IsNot Nothing Then
            Select Case aAppId

                ' Schnittstellen
                Case "fdtAdjustSetValue" : Return RTFdtApplicationId.faiAdjustSetValue
                Case "fdtAssetManagement" : Return RTFdtApplicationId.faiAssetManagement
                Case "fdtAuditTrail" : Return RTFdtApplicationId.faiAuditTrail
                Case "fdtConfiguration" : Return RTFdtApplicationId.faiConfiguration
                Case "fdtDiagnosis" : Return RTFdtApplicationId.faiDiagnosis
                Case "fdtForce" : Return RTFdtApplicationId.faiForce
                Case "fdtManagement" : Return RTFdtApplicationId.faiManagement
                Case "fdtObserve" : Return RTFdtApplicationId.faiObserve
                Case "fdtOfflineCompare" : Return RTFdtApplicationId.faiOfflineCompare
                Case "fdtOfflineParameterize" : Return RTFdtApplicationId.faiOfflineParameterize
                Case "fdtOnlineCompare" : Return RTFdtApplicationId.faiOnlineCompare
                Case "fdtOnlineParameterize" : Return RTFdtApplicationId.faiOnlineParameterize

                ' DTM Objekt abgeleitet
                Case "fdtIdentify" : Return RTFdtApplicationId.faiIdentify
                Case "fdtCalibration" : Return RTFdtApplicationId.faiCalibration

                ' DTM Basis
                Case "fdtMainOperation" : Return RTFdtApplicationId.faiMainOperation
                Case "fdtNetworkManagement" : Return RTFdtApplicationId.faiNetworkManagement

                Case Else : Return RTFdtApplicationId.faiNone
            End Select
        Else
            Return RTFdtApplicationId.faiNone
        End If
    End Function

    '''-----------------------------------------------------------------------------
    ''' <param name="aAppId">RTFdtApplicationId as </param>
    '''-----------------------------------------------------------------------------
    Public Shared Function EncodeApplicationID(ByVal aAppId As RTFdtApplicationId) As String
        ' Inverse of DecodeApplicationID for the sixteen single identifiers. faiNone, faiAll and
        ' any OR-combination match no case and give Nothing.
        Select Case aAppId

            ' Schnittstellen
            Case RTFdtApplicationId.faiAdjustSetValue : Return "fdtAdjustSetValue"
            Case RTFdtApplicationId.faiAssetManagement : Return "fdtAssetManagement"
            Case RTFdtApplicationId.faiAuditTrail : Return "fdtAuditTrail"
            Case RTFdtApplicationId.faiConfiguration : Return "fdtConfiguration"
            Case RTFdtApplicationId.faiDiagnosis : Return "fdtDiagnosis"
            Case RTFdtApplicationId.faiForce : Return "fdtForce"
            Case RTFdtApplicationId.faiManagement : Return "fdtManagement"
            Case RTFdtApplicationId.faiObserve : Return "fdtObserve"
            Case RTFdtApplicationId.faiOfflineCompare : Return "fdtOfflineCompare"
            Case RTFdtApplicationId.faiOfflineParameterize : Return "fdtOfflineParameterize"
            Case RTFdtApplicationId.faiOnlineCompare : Return "fdtOnlineCompare"
            Case RTFdtApplicationId.faiOnlineParameterize : Return "fdtOnlineParameterize"

            ' DTM Objekt abgeleitet
            Case RTFdtApplicationId.faiIdentify : Return "fdtIdentify"
            Case RTFdtApplicationId.faiCalibration : Return "fdtCalibration"

            ' DTM Basis
            Case RTFdtApplicationId.faiMainOperation : Return "fdtMainOperation"
            Case RTFdtApplicationId.faiNetworkManagement : Return "fdtNetworkManagement"

            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Matches single values only, so a combined value such as faiObserve Or faiForce (160) is not
    ''' treated as online. Calibration counts as online, like OnlineParameterize, which it maps to
    ''' in TransformToFdt12ApplicationID.
    ''' </summary>
    Public Shared Function IsOnlineApplicationId(ByVal aAppId As RTFdtApplicationId) As Boolean
        Select Case aAppId
            Case RTFdtApplicationId.faiOnlineParameterize, RTFdtApplicationId.faiDiagnosis, RTFdtApplicationId.faiObserve, RTFdtApplicationId.faiForce, RTFdtApplicationId.faiCalibration : Return True
            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Only the exact faiObserve value qualifies, not a combination containing it.
    ''' </summary>
    Public Shared Function IsObserverApplicationId(ByVal aAppId As RTFdtApplicationId) As Boolean
        Select Case aAppId
            Case RTFdtApplicationId.faiObserve : Return True
            Case Else
                Return False

        End Select
    End Function

    ''' <summary>
    ''' Folds the four derived identifiers onto base identifiers for FDT 1.2. Identify and
    ''' NetworkManagement both become Management, so the mapping cannot be reversed. Everything
    ''' else, including faiNone and combined values, passes through unchanged.
    ''' </summary>
    Public Shared Function TransformToFdt12ApplicationID(ByVal aAppId As RTFdtApplicationId) As CRTFunctionCall.RTFdtApplicationId
        Select Case aAppId
            Case RTFdtApplicationId.faiIdentify : Return RTFdtApplicationId.faiManagement
            Case RTFdtApplicationId.faiCalibration : Return RTFdtApplicationId.faiOnlineParameterize
            Case RTFdtApplicationId.faiMainOperation : Return RTFdtApplicationId.faiConfiguration
            Case RTFdtApplicationId.faiNetworkManagement : Return RTFdtApplicationId.faiManagement
            Case Else
                Return aAppId
        End Select
    End Function

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the three fields; passing Nothing throws NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal aFuncCall As CRTFunctionCall)
        ApplicationID = aFuncCall.ApplicationID
        FunctionId = aFuncCall.FunctionId
        OperationPhase = aFuncCall.OperationPhase
    End Sub

    Public Function CreateXML(ByVal RTContext As CRTContext) As String
        Dim strResult As String = String.Empty
        Try
            With RTContext.XmlHelpers

                ' The template string is edited step by step; each helper call rewrites strXMLDoc
                ' before the next one fills its own placeholder.
                Dim strXMLDoc As String = .GetInstanceXMLForm("FunctionCall", True)
                .ReplaceXMLFormTag(strXMLDoc, "func:functionId", FunctionId, True)
                .ProcessXMLFormTagAttribute(strXMLDoc, "ops:operationPhase", CRTOperationPhase.EncodeOperationPhase(OperationPhase))

                ' When the identifier has no name (faiNone or a combination), the ApplicationId
                ' element is passed to ExtractXMLFormTaggedElement instead of being filled with a
                ' value.
                Dim sEncAppID As String = EncodeApplicationID(ApplicationID)
                If sEncAppID IsNot Nothing Then
                    .ReplaceXMLFormTag(strXMLDoc, "appId:ApplicationId", sEncAppID, True)
                Else
                    Dim nStart As Integer
                    .ExtractXMLFormTaggedElement(strXMLDoc, "appId:ApplicationId", nStart)
                End If

                strResult = strXMLDoc
            End With
        Catch exc As ApplicationException
            strResult = String.Empty
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_create_error") & Environment.NewLine & Environment.NewLine & exc.Message)
        End Try
        Return strResult
    End Function


    Public Function ReadXML(ByVal xmlString As String, ByVal RTContext As CRTContext) As Boolean
        Dim bResult As Boolean = False
        Try
            With RTContext.XmlHelpers
                Dim xmlDoc As System.Xml.XmlDocument = .CreateDocFromXML(xmlString, False)
                Dim fncCallNode As System.Xml.XmlNode = .SelectSingleNode(xmlDoc.DocumentElement, "FDTFunctionCall")

                ' CInt converts the attribute text. Fields assigned before a later failure keep
                ' their new values, because the catch does not restore them.
                FunctionId = CInt(.ReadAttribute("func:functionId", fncCallNode))

                Dim dOperationPhase As New CRTOperationPhase
                ' An operation phase that CRTOperationPhase cannot read falls back to
                ' dopNotSupported instead of failing the whole read.
                If dOperationPhase.ReadFromNode(fncCallNode, RTContext) Then
                    OperationPhase = dOperationPhase.OperationPhase
                Else
                    OperationPhase = CRTOperationPhase.RTDtmOperationPhase.dopNotSupported
                End If

                ' The ApplicationId node is looked up with False and its attribute is read with a
                ' Nothing default; an absent or unknown name decodes to faiNone.
                Dim sAppID As String = .ReadAttribute("applicationId", .SelectSingleNode(fncCallNode, "appId:ApplicationId", False), Nothing, False)
                ApplicationID = DecodeApplicationID(sAppID)


                bResult = True
            End With
        Catch exc As ApplicationException
            bResult = False
            RTContext.LogErrorMessage(Me.GetType.FullName & ": " & RTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & exc.Message)
        End Try
        Return bResult
    End Function

#End Region

End Class
