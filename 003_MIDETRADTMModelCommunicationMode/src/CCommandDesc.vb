#Region "imports"

Imports LANTAVIA.Libraries.ProcessModel

#End Region

''' <summary>
''' Description of one command as the communication database defines it: address, type,
''' priorities, response code table and, per parameter, its key, data type and orders. Open
''' selects the command; CCommand.Create reads the description and closes it.
''' </summary>
Public MustInherit Class CCommandDesc

    Public Sub New()
    End Sub

    Public MustOverride Function Open(ByVal astrId As String) As Boolean

    Public Overridable Sub Close()
    End Sub

    Public MustOverride ReadOnly Property Address() As CCommandAddress
    Public MustOverride ReadOnly Property [Type]() As CCommand.eType
    Public MustOverride ReadOnly Property ReadPriority() As Integer
    Public MustOverride ReadOnly Property WritePriority() As Integer
    Public MustOverride ReadOnly Property ResponseCodeTable() As String
    Public MustOverride ReadOnly Property ParamCount() As Integer

    Public MustOverride Function GetParamId(ByVal anIndex As Integer) As String
    Public MustOverride Function GetServerKey(ByVal anIndex As Integer) As String
    Public MustOverride Function GetDataType(ByVal anIndex As Integer) As CCommandDataType
    Public MustOverride Function GetReadRequestOrder(ByVal anIndex As Integer) As Integer
    Public MustOverride Function GetWriteRequestOrder(ByVal anIndex As Integer) As Integer
    Public MustOverride Function GetReadResponseOrder(ByVal anIndex As Integer) As Integer
    Public MustOverride Function GetWriteResponseOrder(ByVal anIndex As Integer) As Integer
    Public MustOverride Function GetReadBlockSizeId(ByVal anIndex As Integer) As Integer
    Public MustOverride Function GetWriteBlockSizeId(ByVal anIndex As Integer) As Integer
    Public MustOverride Function IsConstant(ByVal anIndex As Integer) As Boolean
    Public MustOverride Function GetConstantValue(ByVal anIndex As Integer) As CProcessValue

    ' Type name classification used when a description parses its data type names.
    Protected Overridable Function IsByteOrderedType(ByVal astrDataType As String) As Boolean
        Return False
    End Function

    Protected Overridable Function IsDate(ByVal astrDataType As String) As Boolean
        Return False
    End Function

    Protected Overridable Function IsString(ByVal astrDataType As String) As Boolean
        Return False
    End Function

    Protected Overridable Function IsElementary(ByVal astrDataType As String) As Boolean
        Return True
    End Function

End Class
