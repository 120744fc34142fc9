' Turns an asynchronous command list into an ordered collection of protocol command objects that
' the runtime walks with First and NextElement. The constructor decides which commands are kept,
' creates each one through the data model's protocol factory and copies the device-busy retry
' settings onto it. The two iteration methods share a 1-based position and a cached current
' element. NextElement needs the command returned by the previous call and steps from that
' command's index.
Imports MIDETRA.DTM.FDT.Runtime

Imports MIDETRA.DTM.Model
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM
Imports jigex.JigBase

Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.DeviceDtmBase

'-----------------------------------------------------------------------------------------------------------------------------------
' CDtmCommandList
'-----------------------------------------------------------------------------------------------------------------------------------
''' -----------------------------------------------------------------------------
''' <summary>
''' List of the device commands built from an asynchronous command list.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmCommandList
    Implements Comm.IRTCommandList

#Region "Variabls"

    ''' <summary>The IRTCommand Objects Collection</summary>
    Private m_Comms As Collection

    ''' <summary>The "List Pointer"</summary>
    Private m_nPosition As Integer

    ''' <summary>The Current IRTCommand Object</summary>
    Private m_Current As Comm.IRTCommand

#End Region

#Region "Interface IRTCommandList"

    ''' <summary>
    ''' Reads the order's write flag once, so every kept command is created for the same direction.
    ''' </summary>
    Public Sub New(ByVal aCommandList As CAsyncCommandList, ByVal aComModule As CCommunicationModule, _
                   ByVal aMirror As CDtmMirror, ByVal aRtContext As MIDETRA.DTM.FDT.Runtime.CRTContext)
        Dim rDataSet As CDtmDataModel
        rDataSet = aRtContext.DataModel
        Dim rIsWrite As Boolean
        rIsWrite = aCommandList.Order.IsWrite

        Dim rSDCDependTable As CSDCDependTable
        rSDCDependTable = aMirror.SDCDependTable
        ' With no dependency table the list stays empty, and First then returns Nothing.
        If rSDCDependTable Is Nothing Then
            m_Comms = New Collection
            Return
        End If

        ' A setting that cannot be read is logged and stored as -1. The -1 later means the command
        ' keeps its own retry value.
        Dim rTryCount As Integer
        Try
            rTryCount = rSDCDependTable.BusyRetryCount
        Catch rEx As Exception
            rTryCount = -1
            aRtContext.LogErrorMessage(String.Format(aMirror.GetDictonaryText("Cannot_get_setting_x_from_table_y"), "DEVICE_BUSY_RETRIES", "_SDC_"))
        End Try

        Dim rTryDelay As Integer
        Try
            rTryDelay = rSDCDependTable.BusyRetryDelay
        Catch rEx As Exception
            rTryDelay = -1
            aRtContext.LogErrorMessage(String.Format(aMirror.GetDictonaryText("Cannot_get_setting_x_from_table_y"), "DEVICE_BUSY_RETRIES_DELAY", "_SDC_"))
        End Try

        m_Comms = New Collection

        Dim rTransIdList As CProcessTransIdList = aCommandList.TransIdList

        ' In a mixed list only the DCC commands are turned into objects. The full list is still
        ' used for the SDC check and for the transaction ids.
        Dim rCommandList As CCommandList = aCommandList
        If aCommandList.IsMixed Then
            rCommandList = aCommandList.GetCommands(CCommand.eClass.DCC)
        End If
        For i As Integer = 0 To rCommandList.Count - 1

            Dim rCommand As CCommand = rCommandList.Me(i)
            Dim rNotRequested As CCommandList = Nothing

            'ACR_JIG00007477 03.07.2007 read & write via bulk corrected

            Dim rBulk As Boolean = True

            ' This scan does not depend on i, so it gives the same answer for every command. One
            ' SDC command anywhere in the order makes rBulk False.
            For j As Integer = 0 To aCommandList.Count - 1
                If aCommandList.Me(j).IsSdcCommand Then
                    rBulk = False
                    Exit For
                End If
            Next

            ' Without bulk, every command is kept. With bulk, only commands whose type matches the
            ' order's direction are kept.
            If (Not rBulk) _
                OrElse (rIsWrite AndAlso rCommand.IsTypeOf(CCommand.eType.Write)) _
                OrElse (Not rIsWrite AndAlso rCommand.IsTypeOf(CCommand.eType.Read)) Then

                'ACR_JIG00007477 03.07.2007 read & write via bulk corrected

                If rIsWrite AndAlso rCommand.IsTypeOf(CCommand.eType.Write) Then

                    ' For a write that does not cover all of its transaction ids, the missing
                    ' parts are fetched and queued ahead of the write itself. Each part is created
                    ' as a non-write command.
                    If Not rCommand.IsCompletely(rTransIdList) Then

                        rNotRequested = aComModule.GetNotRequested(rCommand, rTransIdList)
                        ' Warning: GetNotRequested modified rTransIdList

                        For j As Integer = 0 To rNotRequested.Count - 1

                            Dim rDtmCommand As CDtmCommand = rDataSet.ProtocolFactory.CreateCommandObject(rNotRequested.Me(j), False, aRtContext, Nothing)
                            If rTryCount <> -1 Then
                                rDtmCommand.BusyRetryCount = rTryCount
                            End If
                            If rTryDelay <> -1 Then
                                rDtmCommand.BusyRetryDelay = rTryDelay
                            End If
                            m_Comms.Add(rDtmCommand)
                        Next

                    End If

                End If

                ' rNotRequested is Nothing unless the write branch above filled it for this same
                ' command, because it is reset at the start of each pass.
                Dim rDtmCommandRequested As CDtmCommand = rDataSet.ProtocolFactory.CreateCommandObject(rCommand, rIsWrite, aRtContext, rNotRequested)

                If rTryCount <> -1 Then
                    rDtmCommandRequested.BusyRetryCount = rTryCount
                End If
                If rTryDelay <> -1 Then
                    rDtmCommandRequested.BusyRetryDelay = rTryDelay
                End If

                m_Comms.Add(rDtmCommandRequested)

            End If

        Next

        ' The constructor leaves no current element, so iteration has to begin with First.
        m_nPosition = 0
        m_Current = Nothing

    End Sub

    ''' <summary>
    ''' Compares by reference, scanning from the last index down. A result of 0 means the element
    ''' was not found, since Collection indices start at 1.
    ''' </summary>
    Private Function LookupElementIndex(ByVal aElement As Object) As Integer
        For i As Integer = m_Comms.Count To 1 Step -1
            If m_Comms(i) Is aElement Then
                Return i
            End If
        Next
        Return 0
    End Function

    Public Sub First(ByRef aCommand As MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand, ByRef aDownLoad As Boolean) Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList.First
        m_nPosition = 0
        m_Current = Nothing
        ' When the list is empty, aDownLoad is left as the caller passed it and aCommand becomes
        ' Nothing.
        If m_Comms.Count > 0 Then
            Dim rCommand As CDtmCommand = m_Comms(1)
            m_nPosition = 1
            m_Current = rCommand
            aDownLoad = rCommand.DownloadMode
        End If
        aCommand = m_Current

    End Sub

    Public Sub NextElement(ByRef aCommand As MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand, ByRef aDownLoad As Boolean) Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList.NextElement
        Dim i As Integer = 0
        ' If the caller passes back the current element, the cached position is used. Otherwise
        ' the element's index is looked up.
        If aCommand Is m_Current Then
            i = m_nPosition
        Else
            i = LookupElementIndex(aCommand)
        End If
        aCommand = Nothing
        ' Moves forward only from a known index that is below the last one. For example, with 3
        ' items and i = 2 it returns item 3. With i = 3, or an unknown command (i = 0), it returns
        ' Nothing and keeps the old position.
        If (i > 0) And (i < m_Comms.Count) Then
            i = i + 1
            Dim rCommand As CDtmCommand = m_Comms(i)
            m_nPosition = i
            m_Current = rCommand
            aCommand = m_Current
            aDownLoad = rCommand.DownloadMode
        End If

    End Sub

#End Region

End Class 'CDtmCommandList
