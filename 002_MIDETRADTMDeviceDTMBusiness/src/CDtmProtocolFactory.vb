' Defines the abstract factory that produces the bus-specific data model, communication protocol,
' command objects and database creators. It also defines a default factory that forwards each of
' these requests to a bus-specific factory loaded at run time. Setting ActiveBusCategory on the
' default factory chooses that delegate from a bus-category GUID and loads its assembly by strong
' name through reflection. Until a category has been set, each create method returns Nothing and
' GetDatabaseCreators returns an empty TCreators, so callers must set the category first.
#Region "Imports"

Imports System
Imports System.Diagnostics
Imports System.Reflection
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataServer

#End Region

<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmProtocolFactory

    ''' <summary>
    ''' Holds the category as it was given; comparisons treat it as a GUID string through
    ''' GuidStringsMatch.
    ''' </summary>
    Protected m_ActiveBusCategory As String = String.Empty

    Public Overridable Property ActiveBusCategory() As String
        Get
            Return m_ActiveBusCategory
        End Get
        Set(value As String)
            m_ActiveBusCategory = value
        End Set
    End Property

    Public MustOverride Function GetDatabaseCreators() As CZenvitecModelBase.TCreators

    Public MustOverride Function CreateDataModelObject(ByVal aRTContext As CRTContext) As CDtmDataModel

    Public MustOverride Function CreateCommProtocolObject() As CRTCommProtocol

    Public MustOverride Function CreateCommandObject( _
        ByVal aCommand As CCommand, _
        ByVal bDownload As Boolean, _
        ByVal aRTContext As CRTContext, _
        ByVal aSuspendedCommandList As CCommandList) As CDtmCommand

End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDefaultProtocolFactory
    Inherits CDtmProtocolFactory

    ''' <summary>
    ''' Bus-specific factory that receives all forwarded calls; it stays Nothing until
    ''' ActiveBusCategory is set.
    ''' </summary>
    Private m_SpecificProtocolFactory As CDtmProtocolFactory = Nothing

    Public Sub New()
    End Sub

    Public Overrides Property ActiveBusCategory() As String
        Get
            Return m_ActiveBusCategory
        End Get
        Set(value As String)
            ' A new delegate is created only when none exists yet or the GUID differs from the
            ' current one, so setting the same category again keeps the existing factory.
            If m_SpecificProtocolFactory Is Nothing OrElse _
               Not CRTContext.GuidStringsMatch(value, m_SpecificProtocolFactory.ActiveBusCategory) Then

                Dim specificProtocolFactory As CDtmProtocolFactory = CreateMatchingProtocolFactory(value)
                If specificProtocolFactory Is Nothing Then
                    ' The exception is thrown before any field is assigned, so the previous
                    ' delegate and category stay intact.
                    Throw New InvalidOperationException(String.Format("Unsupported bus category '{0}' rejected.", value))
                End If
                ' The delegate stores the category as well, because the comparison above reads it
                ' from the delegate.
                specificProtocolFactory.ActiveBusCategory = value
                m_SpecificProtocolFactory = specificProtocolFactory
            End If
            m_ActiveBusCategory = value
        End Set
    End Property

    Public Overrides Function GetDatabaseCreators() As CZenvitecModelBase.TCreators
        If m_SpecificProtocolFactory Is Nothing Then
            Return New CZenvitecModelBase.TCreators
        End If
        Return m_SpecificProtocolFactory.GetDatabaseCreators()
    End Function

    Public Overrides Function CreateDataModelObject(ByVal aRTContext As CRTContext) As CDtmDataModel
        If m_SpecificProtocolFactory Is Nothing Then
            Return Nothing
        End If
        Return m_SpecificProtocolFactory.CreateDataModelObject(aRTContext)
    End Function

    Public Overrides Function CreateCommProtocolObject() As CRTCommProtocol
        If m_SpecificProtocolFactory Is Nothing Then
            Return Nothing
        End If
        Return m_SpecificProtocolFactory.CreateCommProtocolObject()
    End Function

    Public Overrides Function CreateCommandObject( _
        ByVal aCommand As CCommand, _
        ByVal bDownload As Boolean, _
        ByVal aRTContext As CRTContext, _
        ByVal aSuspendedCommandList As CCommandList) As CDtmCommand
        If m_SpecificProtocolFactory Is Nothing Then
            Return Nothing
        End If
        Return m_SpecificProtocolFactory.CreateCommandObject( _
            aCommand, bDownload, aRTContext, aSuspendedCommandList)
    End Function

    ''' <summary>
    ''' Maps a bus-category GUID to an assembly name and a factory type name; some GUIDs share a
    ''' target, and an unknown GUID is traced and yields Nothing.
    ''' </summary>
    Public Shared Function CreateMatchingProtocolFactory(ByVal aBusCat As String) As CDtmProtocolFactory
        Dim strAssembly As String = ""
        Dim strProtocolFactory As String = ""

        'PRQA S 2219 EOF
        If (CRTContext.GuidStringsMatch(aBusCat, "036D1691-387B-11D4-86E1-00E0987270B9") OrElse _
            CRTContext.GuidStringsMatch(aBusCat, "036D1692-387B-11D4-86E1-00E0987270B9")) Then
            strAssembly = "MidetraDtmFdtComm_FF"
            strProtocolFactory = "MIDETRA.DTM.DeviceDTM.Business.CFFProtocolFactory"
            'PRQA S 2219 EOF
        ElseIf (CRTContext.GuidStringsMatch(aBusCat, "036D1497-387B-11D4-86E1-00E0987270B9") OrElse _
                CRTContext.GuidStringsMatch(aBusCat, "036D1499-387B-11D4-86E1-00E0987270B9")) Then
            strAssembly = "MidetraDtmFdtComm_PB"
            strProtocolFactory = "MIDETRA.DTM.DeviceDTM.Business.CProfibusProtocolFactory"
            'PRQA S 2219 EOF
        ElseIf (CRTContext.GuidStringsMatch(aBusCat, "036D1498-387B-11D4-86E1-00E0987270B9")) Then
            strAssembly = "MidetraDtmFdtComm_HART"
            strProtocolFactory = "MIDETRA.DTM.DeviceDTM.Business.CHartProtocolFactory"
        End If


        Dim bfdtFactory As CDtmProtocolFactory = Nothing
        If strAssembly <> "" AndAlso strProtocolFactory <> "" Then

            Dim sTokenByte As Byte()
            Dim sToken As String = "null"

            ' The satellite assembly is requested with this assembly's own public key token, so it
            ' must be signed with the same key; an unsigned build asks for PublicKeyToken=null.
            sTokenByte = Assembly.GetExecutingAssembly.GetName().GetPublicKeyToken()

            If (Not sTokenByte Is Nothing) AndAlso _
               (sTokenByte.Length > 0) Then
                sToken = MIDETRA.DTM.FDT.Runtime.CRTConvStr.ByteArrayToHexStr(sTokenByte)
            End If

            ' The fixed version string and the token together form the full display name passed to
            ' Assembly.Load.
            strAssembly = String.Format("{0}, Version={1}, Culture=neutral, PublicKeyToken={2}", strAssembly, "0.9.3598.1111", sToken)
            Try
                Dim assmb As Assembly = Assembly.Load(strAssembly)
                If (Not assmb Is Nothing) Then
                    ' CreateInstance ignores case in the type name and returns Nothing if the type
                    ' is absent; if the type is not a CDtmProtocolFactory, DirectCast throws
                    ' inside this Try.
                    bfdtFactory = DirectCast(assmb.CreateInstance(strProtocolFactory, True), CDtmProtocolFactory)
                End If

            Catch ex As Exception
                ' Load and creation failures are only traced, so the caller receives Nothing,
                ' which the ActiveBusCategory setter turns into InvalidOperationException.
                Trace.WriteLine(ex.Message)
            End Try
        Else
            Dim strMsg As String = "Unknown protocol, couldn't create class factory for bus category " & _
                aBusCat
            Trace.WriteLine(strMsg)
        End If

        Return bfdtFactory
    End Function

End Class
