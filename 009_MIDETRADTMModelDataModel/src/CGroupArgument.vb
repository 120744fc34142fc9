' Presents a group as a function argument. Directory and tree-item flags that are changed through
' the properties are held locally; reads return the local change if there is one and otherwise ask
' the group, using the current user level. Detach writes the held changes back to the group in one
' call and reports ftArgState, or ftNothing when nothing changed.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.ProcessModel

Public Class CGroupArgument : Inherits CValueArgument
    Private m_Group As CGroup = Nothing
    ''' <summary>
    ''' A null CArgProperties means no local change; IsNull is the test used throughout.
    ''' </summary>
    Private m_DirectoryFlags As CArgProperties = New CArgProperties()
    Private m_TreeItemFlags As CArgProperties = New CArgProperties()

    Public Sub New(ByVal aGroup As CGroup)
        m_Group = aGroup
    End Sub

    Public Overrides Function Detach(ByVal astrClient As String) As IFunctionNotify.ftEvent
        Dim eft As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        ' Only a changed flag set is passed on; the other one stays Nothing.
        Dim dirFlags As CArgProperties = Nothing
        Dim treeFlags As CArgProperties = Nothing

        If Not m_DirectoryFlags.IsNull Then
            dirFlags = m_DirectoryFlags
            eft = IFunctionNotify.ftEvent.ftArgState
        End If
        If Not m_TreeItemFlags.IsNull Then
            treeFlags = m_TreeItemFlags
            eft = IFunctionNotify.ftEvent.ftArgState
        End If

        If eft = IFunctionNotify.ftEvent.ftArgState Then
            m_Group.SetArgProperties(dirFlags, treeFlags, True)
        End If

        Return eft
    End Function


    Public Overrides Property DirectoryFlags() As MIDETRA.DTM.PrivateFunctions.TDirectoryFlags
        Get
            If Not m_DirectoryFlags.IsNull Then
                Return m_DirectoryFlags.DirectoryFlags
            End If
            Dim ap As CArgProperties = New CArgProperties()
            ' Only the directory slot is requested; the tree slot is passed as Nothing.
            m_Group.GetArgProperties(ap, Nothing, m_nUserLevel)
            Return ap.DirectoryFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TDirectoryFlags)
            ' Only a value that differs from the group's flags is stored. Setting back the group's
            ' value clears an earlier local change.
            Dim ap As CArgProperties = New CArgProperties()
            m_Group.GetArgProperties(ap, Nothing, m_nUserLevel)
            If ap.DirectoryFlags <> Value Then
                m_DirectoryFlags = New CArgProperties(Value)
            Else
                m_DirectoryFlags = New CArgProperties()
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property ID() As String
        Get
            Dim grpClass As String = m_Group.GetPropertyString("Item ID")
            ' Joins the name, the fixed marker and the group's "Item ID" property, e.g.
            ' "Main;_DIRECTORY;G7".
            Return String.Join(";", New String() {m_Group.Name, "_DIRECTORY", grpClass})
        End Get
    End Property

    Public Overrides Function GetObjectFromToken(ByVal a_strToken As String) As Object
        ' The lookup uses the "_DIRECTORY" type key; the shared Empty value, compared by
        ' reference, maps to Nothing.
        Dim res As CProcessValue = m_Group.GetValueFromTypeKey(a_strToken, "_DIRECTORY")
        If res Is CProcessValue.Empty Then
            Return Nothing
        End If
        Return res.ToString
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Group.Name
        End Get

    End Property
    Public Overrides Property TreeItemFlags() As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags
        Get
            If Not m_TreeItemFlags.IsNull Then
                Return m_TreeItemFlags.TreeItemFlags
            End If
            Dim _argProperties As CArgProperties = New CArgProperties
            m_Group.GetArgProperties(Nothing, _argProperties, m_nUserLevel)
            Return _argProperties.TreeItemFlags
        End Get
        Set(ByVal Value As MIDETRA.DTM.PrivateFunctions.TTreeItemFlags)
            ' Uses the same compare-and-store rule as DirectoryFlags, checked against the group's
            ' tree-item flags for the current user level.
            Dim _argProperties As CArgProperties = New CArgProperties
            m_Group.GetArgProperties(Nothing, _argProperties, m_nUserLevel)
            If _argProperties.TreeItemFlags <> Value Then
                m_TreeItemFlags = New CArgProperties(Value)
            Else
                m_TreeItemFlags = New CArgProperties()
            End If
        End Set
    End Property
End Class
