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

        ' Further names that callers write. Each shares the value of its meaning, so the filter
        ' and the event log IDs treat it as that level.
        ''' <summary>
        ''' Below every level: as a filter it lets every message pass, as a message severity it
        ''' is written only under that filter.
        ''' </summary>
        Deactivated = -1
        none = Deactivated
        rtDebug = Debug
        Debug_2_bit8 = Debug
        Debug_4_bit6 = Debug
        Trace = Debug
        Detail = Debug
        Info = Information
        rtInfo = Information
        Info_8_bit1 = Information
        Hint = Information
        Standard = Information
        warnings = Warning
        Warning_16_bit02 = Warning
        Error_ = [Error]
        errors = [Error]
        Error_32_bit3 = [Error]
        ErrorInProduct = [Error]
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
