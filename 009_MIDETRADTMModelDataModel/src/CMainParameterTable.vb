Option Explicit On 

Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog

''' <summary>
''' The "_MAINPARAMETER" table, with one row per CMainBlockDesc entry whose ID is the entry's
''' index.
''' </summary>
Public Class CMainParameterTable
    Inherits CZenvitecParameterTable

#Region "Datamembers"
    Public Const MAINPARAMETER As String = "_MAINPARAMETER"
#End Region

#Region "Standard columns"
    ''' <summary>
    ''' Values in AddParameter rows are positional and must follow this column order.
    ''' </summary>
    Private Shared m_gTableCols() As String = New String() _
         {"ID", "Name", "Default", "Range", "Class", "Edit", "Conversion", "State"}
#End Region

#Region "Constructors"
    ' Public default constructor.
    Public Sub New()
        ' Does nothing.
    End Sub
#End Region

#Region "Private functions"
    Private Function AddParameter(ByVal anIndex As Integer, _
                                  ByVal aMainParamDesc As CMainParameterDesc, _
                                  ByVal aMainTable As CZenvitecMainTable) As Boolean
        If aMainParamDesc Is Nothing Then Return False

        ' Get model parameter type.
        Dim strModelParamName As String = aMainParamDesc.Name
        ' The short name is looked up in the TYPE column of the MAIN table, and that row's
        ' Name is the model parameter type.
        Dim nIndex As Integer = aMainTable.Find([TYPE], strModelParamName, 0)

        Dim strModelParamType As String = String.Empty
        If nIndex <> -1 Then
            strModelParamType = aMainTable.GetName(nIndex)
        End If

        ' Save edit rule.
        Dim strEdit As String = String.Empty

        ' Use parameter type from MAIN template if it is not 
        ' defined by a model parameter.
        Dim strParamType As String = aMainParamDesc.DataTypeStr
        If strModelParamType <> String.Empty Then
            ' A parameter reference becomes a constant string and forces the type to CSTRING.
            ' Any other model type text is used as is, and the template type is kept.
            If (CZenvitecDependParser.IsParamRef(strModelParamType)) Then
                strEdit = CZenvitecDependParser.MakeConstantString(strModelParamType)
                strParamType = CSTRING
            Else
                strEdit = strModelParamType
            End If
        End If

        ' By position: index to ID, short name to Name, strEdit to Default, type to Class.
        ' Range, Edit, Conversion and State stay empty.
        Dim lsRow() As String = {anIndex.ToString(), strModelParamName, strEdit, _
                                 String.Empty, strParamType, String.Empty, _
                                 String.Empty, String.Empty}

        ' Add row.
        Return MyBase.AddRow(lsRow)
    End Function
#End Region

#Region "Public functions"
    ' Open instance of the model MAIN parameter table
    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.TryOpen(aDatabase, MAINPARAMETER)
    End Function


    ' Get process key of the model MAIN parameter table process model.
    Public Shared ReadOnly Property BlockKey() As CProcessKey
        Get
            Return New CProcessKey(MAINPARAMETER)
        End Get
    End Property

    ' Create a model MAIN parameter table.
    Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase, _
                                  ByVal aMainBlockDesc As CMainBlockDesc) As CMainParameterTable
        Dim lParamTable As New CMainParameterTable

        ' Return success if the table already exists.
        If lParamTable.TryOpen(aDatabase, MAINPARAMETER) Then
            Return lParamTable
        End If

        ' Load model MAIN block information.
        Dim mainTable As New CZenvitecMainTable
        ' Without the MAIN table no parameter types can be resolved, so nothing is created.
        If Not mainTable.Open(aDatabase) Then Return Nothing

        ' Create a new model MAIN parameter table.
        If Not lParamTable.[New]( _
            MAINPARAMETER, m_gTableCols) _
        Then
            Return Nothing
        End If

        ' Add rows to the model MAIN parameter table. 
        Dim nIndex As Integer
        ' AddParameter results are ignored, so a failed row does not stop the others.
        For nIndex = 0 To aMainBlockDesc.ParamCount - 1
            lParamTable.AddParameter(nIndex, aMainBlockDesc.ParamDesc(nIndex), mainTable)
        Next

        ' Add the table to the database.
        aDatabase.AddTable(lParamTable)

        ' Return success.
        Return lParamTable
    End Function
#End Region
End Class 'CMainParameterTable
