Option Explicit

Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog
Imports IXRIRIO.TurboDataSet

Imports MIDETRA.DTM.FW.Versions

''' <summary>
''' Wraps a data set read from one XML file. Name, ContainsTable, AddTable and
''' GetTableDescriptor dereference the data set, so Open must have run first.
''' </summary>
Public Class CZenvitecDatabase
    Inherits LANTAVIA.Libraries.VirtDatabase.CDatabase

#Region "Protected data members"

    Private m_DataSet As CTurboDataSet = Nothing
    Private m_strFilename As String = String.Empty
    Private m_VersionDesc As CVersionDesc = Nothing
    Private m_VersionTable As CZenvitecVersionTable = Nothing
    Private m_TableCache As System.Collections.ArrayList = Nothing
    Private m_BlockTable As CTurboDataTable = Nothing
    Protected m_EventLog As IEventLog = Nothing

#End Region

#Region "Constructors"

    ''' <summary>
    '''  Protected standard constructor
    ''' </summary>
    ''' <remarks>Only used by derived classes which overrides
    ''' GetZenvitecTable or Open (and OpenDataSet or SaveDataSet).
    ''' </remarks>
    Protected Sub New()
        ' Leaves the file name empty, so the Open of this class returns False unless a derived
        ' class overrides it.
        MyBase.New()
    End Sub

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="astrFilename">path to database in file system</param>
    Public Sub New(ByVal astrFileName As String, ByVal aEventLog As IEventLog)
        MyBase.New()

        m_strFilename = astrFileName
        m_EventLog = aEventLog
    End Sub

    ''' <summary>
    ''' Contructor also specifying version description.
    ''' </summary>
    ''' <param name="astrFilename">Path to database in file system.</param>
    ''' <param name="aVersionDesc">Version description of the firmware.</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByVal astrFileName As String, _
                   ByVal aVersionDesc As CVersionDesc, ByVal aEventLog As IEventLog)
        MyBase.New()
        m_strFilename = astrFileName
        m_VersionDesc = aVersionDesc
        m_EventLog = aEventLog
    End Sub

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Create database file in destination path of aDatabase
    ''' </summary>
    ''' <param name="aDatabase">Database object gives path and name of the destination file.</param>
    ''' <param name="astrFilename">Name of the file that should be created.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal astrFileName As String)
        MyBase.New()
        ' The new file goes in the directory of aDatabase. Its extension is taken over only
        ' when astrFileName has none: "lang" next to dir\model.xml becomes dir\lang.xml, while
        ' "lang.dat" keeps .dat.
        Dim lsPath As String = IO.Directory.GetParent(aDatabase.m_strFilename).FullName()

        Dim lsExt As String = String.Empty
        If System.IO.Path.GetExtension(astrFileName) = String.Empty Then
            lsExt = System.IO.Path.GetExtension(aDatabase.m_strFilename)
        End If

        ' Create filename with full path.
        m_strFilename = String.Format("{0}\{1}{2}", lsPath, astrFileName, lsExt)
        ' No version description is passed on, so Open on this instance skips the version
        ' check.
        m_EventLog = aDatabase.m_EventLog
    End Sub


#End Region

#Region "Protected functions"
    ''' <summary>
    ''' Load database from its incarnation in the file system to the data set.
    ''' </summary>
    ''' <param name="aDataSet">Data set to be filled. Will be empty if aDataSet is non-empty on input. </param>
    ''' <param name="astrFilename">path to database in file system</param>
    ''' <returns>True on success, false on error.</returns>
    ''' <remarks></remarks>
    Protected Overridable Function OpenDataSet(ByVal aDataSet As CTurboDataSet, ByVal astrFilename As String) As Boolean
        ' Exceptions are traced and turned into False, so callers only see the flag.
        Try
            aDataSet.readXml(astrFilename)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorException(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Save database in the file system from the data set.
    ''' </summary>
    ''' <param name="aDataSet">Data set to be saved.</param>
    ''' <param name="astrFilename">path to database in file system</param>
    ''' <returns>True on success, false on error.</returns>
    ''' <remarks></remarks>
    Protected Overridable Function SaveDataSet(ByVal aDataSet As CTurboDataSet, ByVal astrFilename As String) As Boolean
        ' Exceptions are traced and turned into False.
        Try
            aDataSet.saveXml(astrFilename)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorException(ex)
        End Try
        Return False
    End Function

#End Region

#Region "Public functions"
    ''' <summary>
    ''' Get the database name from the file path.
    ''' </summary>
    ''' <param name="astrFilename">Path to database file</param>
    ''' <returns>database name</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDatabaseNameFromFileName(ByVal astrFilename As String) As String
        Return System.IO.Path.GetFileNameWithoutExtension(astrFilename)
    End Function

    ''' <summary>
    ''' Create main block group tables.
    ''' </summary>
    ''' <param name="aMainBlockDesc">Desciption of the tables that should be created.</param>
    ''' <returns>True for success, false for failure.</returns>
    ''' <remarks></remarks>
    Public Function CreateMainGroup(ByVal aMainBlockDesc As CMainBlockDesc) As Boolean
        ' The parameter and directory tables must exist before the tree table, which is built
        ' from both. Each Create reuses a table that is already in the data set.
        Dim lMainParamTable As CMainParameterTable = CMainParameterTable.Create(Me, aMainBlockDesc)
        If lMainParamTable Is Nothing Then Return False

        Dim mainDirTable As CMainDirectoryTable = CMainDirectoryTable.Create(Me)
        If mainDirTable Is Nothing Then Return False


        Dim lTree As CMainTreeTable = CMainTreeTable.Create(Me, mainDirTable, lMainParamTable)

        Return lTree IsNot Nothing
    End Function

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Saving the XML-data from dataset to database file. Only valid if database 
    ''' is opend before.
    ''' </summary>
    ''' <returns>True if the file was written.</returns>
    ''' <remarks></remarks>
    Public Function Save() As Boolean
        ' Does nothing if the database was never opened. A failed write is traced and returned
        ' as False.
        If m_DataSet Is Nothing Then Return False

        Return SaveDataSet(m_DataSet, m_strFilename)
    End Function

    ''' <summary>
    ''' Opens a sibling file in the same directory, inheriting the extension only if none is
    ''' given. Returns Nothing if Open fails. No version description is passed, so no version
    ''' check is made.
    ''' </summary>
    Public Function GetDatabaseFromThisLocation(ByVal astrFilename As String) As CZenvitecDatabase

        Dim lsPath As String = IO.Directory.GetParent(m_strFilename).FullName()

        Dim lsExt As String = String.Empty

        If System.IO.Path.GetExtension(astrFilename) = String.Empty Then
            lsExt = System.IO.Path.GetExtension(m_strFilename)
        End If

        Dim lsPathAndName As String = String.Concat(System.IO.Path.Combine(lsPath, astrFilename), lsExt)
        Dim lDatabase As New CZenvitecDatabase(lsPathAndName, m_EventLog)
        If lDatabase.Open() Then Return lDatabase
        Return Nothing
    End Function

#End Region

#Region "Public properties"

    ''' <summary>
    ''' get version description
    ''' </summary>
    ''' <value></value>
    ''' <returns>version description</returns>
    ''' <remarks>No setter, the version description is set by the constructor.</remarks>
    Public ReadOnly Property VersionDesc() As CVersionDesc
        Get
            Return m_VersionDesc
        End Get
    End Property

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Get missing due to ambiguity inherited from base class 
    ''' </summary>
    ''' <value></value>
    ''' <returns>Missing due to ambiguity inherited from base class</returns>
    ''' <remarks>No setter</remarks>
    Public ReadOnly Property GetThisVersionTable() As CZenvitecVersionTable
        Get
            Return m_VersionTable
        End Get
    End Property

    Public ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

#End Region

#Region "Public functions (CDatabase)"
    Public Overridable Function GetZenvitecTable(ByVal astrTableName As String) _
               As CZenvitecTable
        ' Return a zenvitec table even if the requested table is 
        ' not in the database.

        Dim lTable As New CZenvitecTable
        ' The result of Open is ignored, so a table missing from the data set still yields an
        ' object.
        lTable.Open(Me, astrTableName)

        Return lTable
    End Function

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Close database. Clear data set and table cache.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Close()
        ' Only drops the references, and IsOpen becomes False. The version table reference is
        ' kept.
        m_DataSet = Nothing
        m_TableCache = Nothing
    End Sub

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Open database. If version description was set by constructor
    ''' then open version table as well.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function Open() As Boolean
        ' First check that a path and database name have been specified.
        If m_strFilename = String.Empty Then Return False
        ' Create a new data set if necessary.
        If m_DataSet Is Nothing Then
            ' An existing data set is reused when Open is called again, and the file is read
            ' into it.
            m_DataSet = New CTurboDataSet()
        End If
        ' Open the file in the file system and write contents to data set.
        If Not OpenDataSet(m_DataSet, m_strFilename) _
                Then Return False

        ' Check version.
        If m_VersionDesc IsNot Nothing Then
            ' The version check runs only if a version description was given. It needs exactly
            ' one matching row, and zero or several rows fail Open.
            Dim lVersionTable As New CZenvitecVersionTable
            If Not lVersionTable.Open(Me) Then Return False
            m_VersionTable = lVersionTable.SelectVersion(m_VersionDesc)
            If m_VersionTable Is Nothing OrElse m_VersionTable.RowCount <> 1 Then _
                Return False
        End If

        Return True
    End Function

    Public Overrides ReadOnly Property IsOpen() As Boolean
        Get
            ' True as soon as a data set object exists. This includes after a failed file read
            ' or version check in Open.
            Return m_DataSet IsNot Nothing
        End Get
    End Property

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Get name of database from loaded data.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>CAUTION:
    ''' For V20, the database and application share one device name with server and
    ''' version number. The device name is identical to the version description
    ''' Zenvitec.<major>.<minor>. The application name to which the database refers is 
    ''' embeded in the name of the device which is taken here as the database name.
    ''' Schema: <app-name>.<server-name>.<major>.<minor>; example: CL.PS.1.0
    ''' </remarks>
    Public Overrides ReadOnly Property Name() As String
        Get
            ' Throws a NullReferenceException if the database was never opened.
            Return m_DataSet.name
        End Get
    End Property

    '------------------------------------------------------------------------------
    ''' <summary>
    ''' Get version string
    ''' </summary>
    ''' <value></value>
    ''' <returns>Version</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Version() As String
        Get
            If m_VersionDesc Is Nothing Then
                ' Placeholder when no version description was given.
                Return "?.?"
            End If
            Return m_VersionDesc.Version
        End Get
    End Property

    Public Overrides Function ContainsTable(ByVal astrTableName As String) As Boolean
        Return (m_DataSet.getTable(astrTableName) IsNot Nothing)
    End Function

    Public Overrides Function AddTable(ByVal aTable As LANTAVIA.Libraries.VirtDatabase.CDatabaseTable, ByVal abIsCached As Boolean) As Boolean
        ' HINT: only TurboDataTables can be added
        If Not TypeOf aTable.Descriptor Is CTurboDataTable Then Return False

        Dim lDataTable As CTurboDataTable = aTable.Descriptor
        If lDataTable Is Nothing Then Return False

        ' table is already part of the database
        If Me.ContainsTable(aTable.TableName) Then Return abIsCached

        ' add table to database
        Try
            m_DataSet.addTable(lDataTable, aTable.TableName)
            Return True
        Catch ex As Exception
            CTraceLog.TraceErrorException(ex)
        End Try
        Return False
    End Function

    Public Overrides Function GetTableDescriptor(ByVal astrTableName As String) As Object
        Return m_DataSet.getTable(astrTableName)
    End Function

#End Region


End Class 'CZenvitecDatabase
