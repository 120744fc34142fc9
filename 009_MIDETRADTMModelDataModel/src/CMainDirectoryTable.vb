Option Explicit

Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog


''' <summary>
''' Directory of the MAIN block: a single row naming the "_MAINDIRECTORY" table.
''' </summary>
Public Class CMainDirectoryTable
    Inherits CZenvitecDirectoryTable

#Region "Datamembers (CMainDirectoryTable)"

    ' Standard table name.
    Public Const MAINDIRECTORY As String = "_MAINDIRECTORY"

#End Region

#Region "Standard columns (CMainDirectoryTable)"
    ' Standard table columns.
    Private Shared m_gTableCols() As String = New String() _
         {"ID", "Name"}
#End Region

    ''' <summary>
    ''' Default constructor is only used by static method Create.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

#Region "Public functions"
    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Open instance of the model MAIN directory table.
    ''' </summary>
    ''' <param name="aDatabase">Database that contains the directory table.</param>
    ''' <returns>True if the table exists and can be opened, false otherwise.</returns>
    ''' <remarks>The only instance of the MAIN directory table has no identifying 
    ''' information. A database contains only one instance of the table 
    ''' and the name of the directory table is the same as for all other
    ''' happenings.
    ''' </remarks>
    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        ' Opens only an existing table and never creates one; use Create for that.
        Return MyBase.TryOpen(aDatabase, MAINDIRECTORY)
    End Function

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Create a model MAIN directory table.
    ''' </summary>
    ''' <param name="aDatabase">Model database to which this table shall be added.</param>
    ''' <returns>The new directory table or nothing if the table cannot be created.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function Create(ByVal aDatabase As CZenvitecDatabase) As CMainDirectoryTable
        Dim lDirectoryTable As New CMainDirectoryTable

        ' If the table already exists, open it and return success.
        If lDirectoryTable.TryOpen(aDatabase, MAINDIRECTORY) Then
            Return lDirectoryTable
        End If

        ' Create a new diretory table.
        If Not lDirectoryTable.[New](MAINDIRECTORY, m_gTableCols) _
        Then
            Return Nothing
        End If

        ' Add directory of MAIN block.
        Dim lsRow() As String = New String() {"0", MAINDIRECTORY}
        lDirectoryTable.AddRow(lsRow)

        ' Add the table to the database.
        aDatabase.AddTable(lDirectoryTable)

        ' Return success.
        Return lDirectoryTable
    End Function

#End Region

End Class 'CMainDirectoryTable
