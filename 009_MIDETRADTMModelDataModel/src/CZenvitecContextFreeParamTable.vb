Option Explicit

Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog

''' <summary>
''' A copy of a block's parameter table stored as "&lt;block&gt;:ContextFree". Edit texts of
''' rows without an edit format go to PARAMCLASS. Post-read rules that refer to D_PARAMETERS go
''' to DIAGNOSTICS.
''' </summary>
Public Class CZenvitecContextFreeParamTable
    Inherits CZenvitecParameterTable

#Region "Table extension for context-free tables"
    ''' <summary>
    ''' IsContextFreeOf and Create both rely on this suffix to tell the copy from its source
    ''' block.
    ''' </summary>
    Private Const CONTEXTFREE As String = ":ContextFree"
#End Region

#Region "Column names"
    ' Column names (in addition or different to CZenvitecParameterTable).
    Public Const PARAMCLASS As String = "PARAMCLASS"
    Public Const DIAGNOSTICS As String = "DIAGNOSTICS"
#End Region

#Region "Column related type and column list definitions"

    ' Type def: Column name and data type of a datasheet table column.
    Private Shared m_gColumnTypes() As CZenvitecTable.TItem = { _
                     New TItem(NAME, CType(System.TypeCode.String, System.TypeCode)), _
                     New TItem(COMMENT, CType(System.TypeCode.String, System.TypeCode)), _
                     New TItem([DEFAULT], CType(System.TypeCode.String, System.TypeCode)), _
                     New TItem(RANGE, CType(System.TypeCode.String, System.TypeCode)), _
                     New TItem(UNIT, CType(System.TypeCode.String, System.TypeCode)), _
                     New TItem(PREEDIT, CType(System.TypeCode.Boolean, System.TypeCode)), _
                     New TItem(POSTEDIT, CType(System.TypeCode.Boolean, System.TypeCode)), _
                     New TItem(PREREAD, CType(System.TypeCode.Boolean, System.TypeCode)), _
                     New TItem(POSTREAD, CType(System.TypeCode.Boolean, System.TypeCode)), _
                     New TItem(PREWRITE, CType(System.TypeCode.Boolean, System.TypeCode)), _
                     New TItem(POSTWRITE, CType(System.TypeCode.Boolean, System.TypeCode)), _
                     New TItem(CONVERSION, CType(System.TypeCode.String, System.TypeCode)), _
                     New TItem(PARAMCLASS, CType(System.TypeCode.Object, System.TypeCode)), _
                     New TItem(DIAGNOSTICS, CType(System.TypeCode.Boolean, System.TypeCode)) _
                                        }

    ' Type def: Column name and data type of ambiguous datasheet table column.
    Private Shared m_gAmbiguousTypes() As CZenvitecTable.TItem = { _
       New TItem(CVALUE, CType(System.TypeCode.String, System.TypeCode)), _
       New TItem("CONTROL", CType(System.TypeCode.Object, System.TypeCode)) _
                                        }

#End Region

#Region "Protected functions"
    ' Check whether the parameter is specified in edit format.
    Protected Function IsEditFormat(ByVal anRow As Integer) As Boolean
        ' A row counts as having an edit format when its format text is not empty.
        Return (Me.GetFormat(anRow) <> String.Empty)
    End Function

    Protected Function IsDiagnostics(ByVal anRow As Integer) As Boolean
        Dim strPostRead As String = Me.GetPostRead(anRow)

        ' Check if post-read rule is specified.
        If strPostRead = String.Empty Then
            Return False
        End If

        ' Diagnostic is an instance of D_PARAMETERS
        Return strPostRead.IndexOf("&D_PARAMETERS") <> -1
    End Function

    Protected Overrides ReadOnly Property DataTypeTable() As CZenvitecTable.TItem()
        Get
            Return m_gColumnTypes
        End Get
    End Property
#End Region

#Region "Public functions"
    Public Shared Function IsContextFreeOf(ByVal aTable As CZenvitecTable, _
           ByVal astrTable As String) As Boolean
        Dim strTableName As String = aTable.TableName
        ' Example: "VALVE:ContextFree" matches "VALVE". A name without the suffix never
        ' matches.
        If Not strTableName.EndsWith(CONTEXTFREE) Then Return False
        strTableName = strTableName.Substring(0, strTableName.Length() - _
                                              CONTEXTFREE.Length())
        Return (strTableName = astrTable)
    End Function

    Public Shared Function Create(ByVal aModelBase As CZenvitecModelDatabase, _
                                  ByVal astrBlock As String) As CZenvitecContextFreeParamTable
        Try
            Dim strTableName As String = astrBlock & CONTEXTFREE
            Dim lDatabase As CZenvitecDatabase = aModelBase.Database
            Dim lParamTable As New CZenvitecContextFreeParamTable

            ' Open and return the table, if the table already exists.
            If lParamTable.TryOpen( _
                aModelBase, _
                strTableName) _
            Then
                Return lParamTable
            End If

            ' Otherwise create a new table.
            Dim lZenvitecParameterTable As New CZenvitecParameterTable
            If Not lZenvitecParameterTable.Open( _
                            aModelBase, astrBlock) _
            Then
                Return Nothing
            End If

            ' Same columns as the source block, so AddTable can copy rows one to one.
            ' PARAMCLASS and DIAGNOSTICS must be added before the loop writes to them.
            lParamTable.[New]( _
                            strTableName, _
                            lZenvitecParameterTable.ColumnNames)

            ' Copy the data of the superior block (ZenvitecParameterTable).
            lParamTable.AddTable(lZenvitecParameterTable)

            ' Add a PARAMCLASS column.
            lParamTable.AddCol(PARAMCLASS)

            ' Add a DIAGNOSTICS column.
            lParamTable.AddCol(DIAGNOSTICS)

            ' Then for each context free parameter,
            Dim nRow As Integer
            ' Each value is moved, not copied: the source cell is cleared after the new column
            ' is filled.
            For nRow = 0 To lParamTable.RowCount - 1
                ' Analyze the structure: edit format and diagnostics.
                ' Context free parameters primarily have no edit format.
                ' Save the edit format if not present.
                If Not lParamTable.IsEditFormat(nRow) Then
                    ' Copy the contents of EDIT to PARAMCLASS but set EDIT contents to empty.
                    Dim strParamClass As String = lParamTable.GetEdit(nRow)

                    lParamTable.SetItemString(nRow, PARAMCLASS, strParamClass)
                    lParamTable.SetItemString(nRow, "Edit", String.Empty)
                End If

                ' Save diagnostics (DPARAMETERS).
                If lParamTable.IsDiagnostics(nRow) Then
                    ' Copy the contents of POSTREAD to DIAGNOSTICS but set POSTREAD contents to empty.
                    Dim strPostRead As String = lParamTable.GetPostRead(nRow)

                    lParamTable.SetItemString(nRow, DIAGNOSTICS, strPostRead)
                    lParamTable.SetItemString(nRow, POSTREAD, String.Empty)
                End If
            Next

            ' Add the table to the database.
            lDatabase.AddTable(lParamTable)

            Return lParamTable


        Catch ex As Exception

            ' Error trace.
            CTraceLog.TraceErrorExceptionCC(aModelBase.Database.EventLog, ex)

        End Try
        ' Any exception on the way is traced to the database event log and gives Nothing.
        Return Nothing
    End Function

    Public Function GetParamClass(ByVal anRow As Integer) As String
        Return Me.GetItemString(anRow, PARAMCLASS)
    End Function
#End Region

    Public Overrides Function GetColType(ByVal astrColumn As String) As System.TypeCode
        Dim nIndex As Integer
        For nIndex = 0 To m_gAmbiguousTypes.Length - 1
            If (m_gAmbiguousTypes(nIndex).strColumn = astrColumn) Then
                Return CType(m_gAmbiguousTypes(nIndex).dataType, _
                             System.TypeCode)
            End If
        Next

        Return MyBase.GetColType(astrColumn)
    End Function

End Class 'CZenvitecContextFreeParamTable
