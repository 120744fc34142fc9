' Opens the model database's "_MAIN" table through the base class and reads typed settings from
' it. GetNameOfType maps a "Type" key to its "Name" column with GetRefString, and IsCmdOptimize
' passes the OPTIMIZE_CMDSEQ entry to CZenvitecTable.IsOn to get a flag.
Imports MIDETRA.DTM.Model.DataModel

Public Class CZenvitecComMainTable
    Inherits CZenvitecTable

    Private Const DEVICESTATUS As String = "DEVICE_STATUS"
    Private Const OPTIMIZE_CMDSEQ As String = "OPTIMIZE_CMDSEQ"
    Private Const DEVICESTATUSCOMMAND As String = "DEVICE_STATUS_COMMAND"

    Public Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return MyBase.Open(aModelDatabase, "_MAIN")
    End Function

    Public Overridable Function TryOpen(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return MyBase.TryOpen(aModelDatabase, "_MAIN")
    End Function

    Public Function GetNameOfType(ByVal astrType As String) As String
        ' Starting from String.Empty means the caller gets an empty name if GetRefString leaves
        ' the variable unchanged.
        Dim strName As String = String.Empty
        GetRefString("Type", "Name", astrType, strName)
        Return strName
    End Function

    Public ReadOnly Property IsCmdOptimize() As Boolean
        Get
            Return CZenvitecTable.IsOn(GetNameOfType(OPTIMIZE_CMDSEQ))
        End Get
    End Property
End Class
