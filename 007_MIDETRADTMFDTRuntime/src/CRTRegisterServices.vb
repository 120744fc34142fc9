Imports Microsoft.Win32

''' <summary>
''' COM registration of a DTM class for the FDT frames: the class is entered in the FDT DTM
''' component category and in the category of the protocol it communicates with.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public NotInheritable Class CRTRegisterServices

    ''' <summary>Protocols a DTM communicates with.</summary>
    Public Enum RTCommProtocolId
        Hart
    End Enum

    Private Const CATID_FDT_DTM As String = "{036D1490-387B-11D4-86E1-00E0987270B9}"
    Private Const CATID_HART As String = "{036D1498-387B-11D4-86E1-00E0987270B9}"

    Private Sub New()
    End Sub

    Private Shared Function ProtocolCategory(ByVal aProtocol As RTCommProtocolId) As String
        Select Case aProtocol
            Case RTCommProtocolId.Hart
                Return CATID_HART
            Case Else
                Throw New ArgumentOutOfRangeException("aProtocol")
        End Select
    End Function

    Private Shared Function CategoriesKeyName(ByVal aType As Type) As String
        Return "CLSID\{" & aType.GUID.ToString().ToUpperInvariant() & "}\Implemented Categories"
    End Function

    Public Shared Sub Register(ByVal aType As Type, ByVal aProtocol As RTCommProtocolId)
        Using Categories As RegistryKey = Registry.ClassesRoot.CreateSubKey(CategoriesKeyName(aType))
            Categories.CreateSubKey(CATID_FDT_DTM).Close()
            Categories.CreateSubKey(ProtocolCategory(aProtocol)).Close()
        End Using
    End Sub

    Public Shared Sub Unregister(ByVal aType As Type)
        Using Categories As RegistryKey = Registry.ClassesRoot.OpenSubKey(CategoriesKeyName(aType), True)
            If Categories Is Nothing Then Return
            Categories.DeleteSubKey(CATID_FDT_DTM, False)
            For Each Protocol As RTCommProtocolId In [Enum].GetValues(GetType(RTCommProtocolId))
                Categories.DeleteSubKey(ProtocolCategory(Protocol), False)
            Next
        End Using
    End Sub

End Class
