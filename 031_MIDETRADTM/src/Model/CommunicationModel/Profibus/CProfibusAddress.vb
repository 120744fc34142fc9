' Holds a PROFIBUS command address made of a slot and an absolute index, both parsed from strings.
' A value of -1 marks a part that was never parsed. IsValid requires both parts, and ToString
' joins them as "slot.index".
Imports System
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.CommunicationModel

Namespace Model.CommunicationModel.Profibus
Public Class CProfibusAddress
    Inherits CCommandAddress

    ''' <summary>
    ''' -1 is the unparsed marker that IsValid tests against.
    ''' </summary>
    Private m_nSlot As Short = -1
    Private m_nRelIndex As Short = -1        'Not compliant with T3K version 1.0
    Private m_nAbsIndex As Short = -1

    ' --------------------------------------------------------------------------
    ' constructor methods
    ' --------------------------------------------------------------------------
    Public Sub New(ByVal astrSlot As String, ByVal astrRelIndex As String, ByVal astrAbsIndex As String)
        ' Parsing stops at the first failure, which is silently ignored. For ("3", x, "abc"), Slot
        ' becomes 3, AbsIndex stays -1 and IsValid is False. A null string also leaves its field
        ' at -1.
        Try
            m_nSlot = Short.Parse(astrSlot)
            m_nAbsIndex = Short.Parse(astrAbsIndex)
        Catch x As Exception
            'do nothing
        End Try
    End Sub

    ' --------------------------------------------------------------------------
    ' public class properties
    ' --------------------------------------------------------------------------
    Public ReadOnly Property Slot() As Short
        Get
            Return m_nSlot
        End Get
    End Property

    Public ReadOnly Property RelIndex() As Short
        Get
            Return m_nRelIndex
        End Get
    End Property

    Public ReadOnly Property AbsIndex() As Short
        Get
            Return m_nAbsIndex
        End Get
    End Property

    ' --------------------------------------------------------------------------
    ' public class methods
    ' --------------------------------------------------------------------------
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            ' Any negative part, whether the -1 marker or a parsed "-5", makes the address
            ' invalid.
            If m_nSlot < 0 OrElse m_nAbsIndex < 0 Then
                Return False
            End If

            Return True
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' For example, slot 3 and index 47 give "3.47", and an unparsed address gives "-1.-1".
        Return String.Format("{0}.{1}", m_nSlot, m_nAbsIndex)
    End Function

End Class
End Namespace
