Option Explicit On
Option Strict On

Public Interface ITracer

#Region "Sub Types"

    ''' <summary>
    ''' Order matters: the severity filter compares these ordinals and event log IDs are derived
    ''' from them.
    ''' </summary>
    Enum RTSeverity
        Debug
        Information
        Warning
        [Error]
        Critical
    End Enum

#End Region

#Region "Methods"

    Sub TraceMessage(ByVal aMessage As String, ByVal aSeverity As RTSeverity, ByVal aSource As String)

#End Region

#Region "Properties"

    ReadOnly Property Enabled() As Boolean
    Property IndentLevel() As Integer

#End Region

End Interface
