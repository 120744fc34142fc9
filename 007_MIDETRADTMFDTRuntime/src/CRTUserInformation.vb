Imports System.Xml

''' <summary>
''' The user working with the DTM as the frame tells it (IDtm.Config).
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTUserInformation

    ''' <summary>User levels of the frame; ulUnknown until the frame has told one.</summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum RTUserLevel
        ulUnknown = 0
        ulObserver = 1
        ulOperator = 2
        ulMaintenance = 3
        ulPlanningEngineer = 4
        ulAdministrator = 5
        ulOEMService = 6
    End Enum

    ''' <summary>The same levels as the DTM's own roles compare them (equal numbers).</summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Enum RTDtmUserLevel
        dulObserver = RTUserLevel.ulObserver
        dulOperator = RTUserLevel.ulOperator
        dulMaintenance = RTUserLevel.ulMaintenance
        dulPlanningEngineer = RTUserLevel.ulPlanningEngineer
        dulAdministrator = RTUserLevel.ulAdministrator
        dulOEMService = RTUserLevel.ulOEMService
    End Enum

    Private m_UserLevel As RTUserLevel = RTUserLevel.ulUnknown
    Private m_UserName As String = String.Empty

    Public ReadOnly Property UserLevel() As RTUserLevel
        Get
            Return m_UserLevel
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

    Public Shared Function DecodeUserLevel(ByVal aLevel As String) As RTUserLevel
        Select Case aLevel
            Case "observer" : Return RTUserLevel.ulObserver
            Case "operator" : Return RTUserLevel.ulOperator
            Case "maintenance" : Return RTUserLevel.ulMaintenance
            Case "planningEngineer" : Return RTUserLevel.ulPlanningEngineer
            Case "administrator" : Return RTUserLevel.ulAdministrator
            Case "OEMService" : Return RTUserLevel.ulOEMService
            Case Else : Return RTUserLevel.ulUnknown
        End Select
    End Function

    ''' <summary>
    ''' Reads the frame's user information document: the userLevel and name attributes of its
    ''' UserInformation element. Returns False, keeping the previous user, when it cannot be read.
    ''' </summary>
    Public Function ReadXML(ByVal aXml As String, ByVal aRTContext As CRTContext) As Boolean
        Try
            With aRTContext.XmlHelpers
                Dim Doc As XmlDocument = .CreateDocFromXML(aXml, False)
                Dim Node As XmlNode = .SelectSingleNode(Doc, "//*[local-name()='UserInformation']", True, Nothing)
                m_UserLevel = DecodeUserLevel(.ReadAttribute("userLevel", Node, Nothing, True))
                m_UserName = CRTConvStr.NothingToEmptyString(.ReadAttribute("name", Node, Nothing, False))
            End With
            Return True
        Catch ex As ApplicationException
            aRTContext.LogErrorMessage(Me.GetType.FullName & ": " & aRTContext.GetRuntimeDictionaryMessage("xml_read_error") & Environment.NewLine & Environment.NewLine & ex.Message)
            Return False
        End Try
    End Function

End Class
