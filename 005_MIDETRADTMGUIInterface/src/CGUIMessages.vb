Option Strict On
Option Explicit On

''' <summary>
''' Class to get and set messages from and to Outside the assembly 
''' </summary>
Public Class CGUIMessages

    Private Const cErrEvaluateEntry As String = "Error evaluating entry of XML Configuration (DTMCommon): table={0}, key={1}"
    Private Const cWarnKeyNotFound As String = "Warning key not supported in XML Configuration (DTMCommon): table={0}, key={1}"

    ''' <summary>
    ''' Each key is the index into m_Message, so this order must match the array initializer
    ''' below.
    ''' </summary>
    Public Enum Keys
        ErrEvaluateEntry = 0
        WarnKeyNotFound = 1

        ' The names that the GUI controls and the parameter grid write. Each call site passes the
        ' table as {0} and the key as {1}, and reports one of the two cases: a known key whose
        ' value could not be used, or a key the table does not support.
        InvalidConfigInTable = ErrEvaluateEntry
        ConfWrongEntry = ErrEvaluateEntry
        errWrongConfEntryInTable = ErrEvaluateEntry
        DEFINED_VALUE_FOR_KEY__0__IS_NOT_SUPPORTED__1__ = ErrEvaluateEntry
        IncorrectConfPattern = ErrEvaluateEntry
        UnknownConfiguration = ErrEvaluateEntry
        ApplicationAreaConfigEntryUnknown = ErrEvaluateEntry
        TableHasUnknownValue = ErrEvaluateEntry
        UnSupportedKeywordInTable = WarnKeyNotFound
        ConfUnknownEntry = WarnKeyNotFound
        errNoEntryInTable = WarnKeyNotFound
        No_VALUE_DEFINED_FOR_KEY__0__DEFINED_IN_TABLE__1__ = WarnKeyNotFound
        IncorrectEntry = WarnKeyNotFound
        WrongConfiguration = WarnKeyNotFound
        ApplicationAreaConfigEntryInvalid = WarnKeyNotFound
        TableHasNoColumn = WarnKeyNotFound
    End Enum

    ''' <summary>
    ''' The array is shared, so SetLanguageText changes the text for every caller in the
    ''' process. Replacement texts should keep the {0} table and {1} key placeholders.
    ''' </summary>
    Private Shared m_Message() As String = { _
        cErrEvaluateEntry, _
        cWarnKeyNotFound _
    }

    Public Shared ReadOnly Property Item(ByVal key As Keys) As String
        Get
            ' An enum value outside 0 to 1 raises IndexOutOfRangeException.
            Return m_Message(key)
        End Get
    End Property

    Public Shared Sub SetLanguageText(ByVal aKey As Keys, ByVal aText As String)
        m_Message(aKey) = aText
    End Sub

End Class 'CGUIMessages 
