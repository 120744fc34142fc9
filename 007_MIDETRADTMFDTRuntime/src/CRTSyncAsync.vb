Imports System.Threading

''' <summary>
''' Lets a synchronous FDT call wait for an asynchronous completion while the thread keeps
''' pumping window messages (the completion may arrive through them). A Proceed that comes before
''' the wait is kept, so the wait then returns at once.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTSyncAsync

    Private Const WAIT_TIMEOUT_MS As Integer = 300000
    Private Const POLL_INTERVAL_MS As Integer = 10

    Private ReadOnly m_Proceeded As New ManualResetEvent(False)

    ''' <summary>
    ''' Returns True once Proceed is called, False when none comes within five minutes.
    ''' </summary>
    Public Function WaitWithMessageLoop() As Boolean
        Dim Started As DateTime = DateTime.UtcNow
        Do
            If m_Proceeded.WaitOne(POLL_INTERVAL_MS, False) Then
                m_Proceeded.Reset()
                Return True
            End If
            System.Windows.Forms.Application.DoEvents()
        Loop While (DateTime.UtcNow - Started).TotalMilliseconds < WAIT_TIMEOUT_MS
        Return False
    End Function

    Public Sub Proceed()
        m_Proceeded.Set()
    End Sub

End Class
