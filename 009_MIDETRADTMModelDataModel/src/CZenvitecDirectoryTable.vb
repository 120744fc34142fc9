' Gives typed access to the rows of the directory table. Both Open overloads load the table named
' by the inherited DIRECTORY constant, one from a plain database and one from a model database.
' After that, every getter reads one string cell of the given row through the base GetItemString,
' keyed by one of the column-name constants below. CMainDirectoryTable inherits these getters but
' opens its own table through TryOpen with MAINDIRECTORY.
Option Explicit


Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog
Imports IXRIRIO.TurboDataSet

Public Class CZenvitecDirectoryTable
    Inherits CZenvitecTable

    ' Column names
    Public Const VIEW As String = "View"
    ''' <summary>
    ''' No getter below reads this column; it can only be reached through GetItemString with this
    ''' name.
    ''' </summary>
    Public Const VIEW_IDENTAREASPECIFIC As String = "ViewIdentAreaSpecific"
    Public Const STATE As String = "State"
    Public Const PREREAD As String = "PreRead"
    Public Const PREEDIT As String = "PreEdit"
    Public Const PREWRITE As String = "PreWrite"
    Public Const POSTREAD As String = "PostRead"
    Public Const POSTEDIT As String = "PostEdit"
    Public Const POSTWRITE As String = "PostWrite"

    ''' <summary>
    ''' Both overloads open the same table name and differ only in the kind of database passed.
    ''' </summary>
    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.Open(aDatabase, DIRECTORY)
    End Function

    Public Overloads Function Open(ByVal aModelDatabase As CZenvitecModelDatabase) As Boolean
        Return MyBase.Open( _
            aModelDatabase, _
            DIRECTORY)
    End Function

    ''' <summary>
    ''' Returns the columns actually present in the opened table, which may be more or fewer than
    ''' the constants declared here.
    ''' </summary>
    Public ReadOnly Property Properties() As String()
        Get
            Return Me.ColumnNames
        End Get
    End Property

    ''' <summary>
    ''' Each getter passes the row index and the column name straight to the base class. What it
    ''' returns for an unknown column or an out-of-range row is decided there.
    ''' </summary>
    Public Function GetView(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, VIEW)
    End Function

    Public Function GetState(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, STATE)
    End Function

    Public Function GetPreRead(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, PREREAD)
    End Function

    Public Function GetPreEdit(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, PREEDIT)
    End Function

    Public Function GetPreWrite(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, PREWRITE)
    End Function

    Public Function GetPostRead(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, POSTREAD)
    End Function

    Public Function GetPostEdit(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, POSTEDIT)
    End Function

    Public Function GetPostWrite(ByVal anRow As Integer) As String
        Return MyBase.GetItemString(anRow, POSTWRITE)
    End Function

End Class 'CZenvitecDirectoryTable
