' Holds a fixed snapshot of channel objects taken from a Hashtable, lets callers walk it with
' First and NextOf, and forwards property-bag persistence to each channel. The walk keeps the last
' returned channel and its index, so NextOf on that same channel needs no search; any other
' channel is located by reference. The order follows the Hashtable's enumeration order, which
' Hashtable does not define.
Option Explicit On
Option Strict On

Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System
Imports MIDETRA.DTM.FDT.Runtime

Imports MIDETRA.DTM.FDT.Description
Imports MIDETRA.DTM.FDT.Runtime.Impl
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versions
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.FDT.Runtime.DE
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.Communication.Models.Setup.BusTypes
Imports MIDETRA.DTM.Models.Data
Imports MIDETRA.DTM.FDT.RDL
Imports MIDETRA.DTM.Models.Setup

<ComVisible(False)> _
Public Class CDtmChannelList
    Implements IRTChannelList, IRTPersist

#Region "Class member"
    Private m_Channels() As IRTChannel
    Private m_nPosition As Int32
    Private m_Current As IRTChannel
#End Region

    Public Sub New(ByVal aChannels As Hashtable)
        ' An empty table gives ReDim an upper bound of -1, which is an empty array. Each value
        ' must be an IRTChannel, or CopyTo fails.
        ReDim m_Channels(aChannels.Count - 1)
        aChannels.Values.CopyTo(m_Channels, 0)

        ' Position -1 with no current element means the walk has not started.
        m_nPosition = -1
        m_Current = Nothing
    End Sub

    Private Function LookupElementIndex(ByVal anElement As IRTChannel) As Int32
        For i As Int32 = m_Channels.Length - 1 To 0 Step -1
            ' The comparison is by reference, not by equality; -1 means the channel is not in this
            ' list, and NextOf then returns Nothing.
            If m_Channels.GetValue(i) Is anElement Then Return i
        Next

        Return -1
    End Function


    Public Function First() As IRTChannel Implements IRTChannelList.First
        If m_Channels.Length > 0 Then
            m_nPosition = 0
            m_Current = m_Channels(m_nPosition)
        Else
            m_nPosition = -1
            m_Current = Nothing
        End If
        
        Return m_Current
    End Function

    Public Function NextOf(ByVal aCurrent As IRTChannel) As IRTChannel Implements IRTChannelList.NextOf
        Dim nCurrent As Int32

        If Not aCurrent Is m_Current Then
            nCurrent = LookupElementIndex(aCurrent)
        Else
            nCurrent = m_nPosition
        End If

        ' The walk stops at the last index. With three channels, NextOf on the third gives
        ' nCurrent 2; the test 2 < 2 fails, Nothing is returned, and the position and current
        ' element stay unchanged.
        If nCurrent >= 0 _
        AndAlso nCurrent < m_Channels.Length - 1 Then
            m_nPosition = nCurrent + 1
            m_Current = m_Channels(m_nPosition)

            Return m_Current
        End If

        Return Nothing
    End Function


    Public Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
    End Sub

    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        ' Read values from property bag. 
        For Each aPersist As IRTPersist In m_Channels
            ' Each channel must also implement IRTPersist; otherwise the For Each conversion
            ' throws InvalidCastException.
            aPersist.ReadFromPropBag(aPropBag)
        Next
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        ' Write current parameter value to property bag. 
        For Each aPersist As IRTPersist In m_Channels
            aPersist.WriteToPropBag(aPropBag)
        Next
    End Sub
End Class
