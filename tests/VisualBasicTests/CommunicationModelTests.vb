Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Comm_HART
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel
Imports Xunit

''' <summary>
''' The communication model (003) over the shipped device database of the generic HART DTM
''' (016 XMLData): its model database, the HART command database and its dictionaries.
''' </summary>
Public Class CommunicationModelTests

    ''' <summary>
    ''' Collects the text of each reported event in order; CreateModule joins the texts into the
    ''' assertion message, so a failed module creation shows why.
    ''' </summary>
    Private Class CListEventLog
        Implements IEventLog
        Public ReadOnly Messages As New List(Of String)
        Public Sub Report(ByVal aMessage As CEventMessage) Implements IEventLog.Report
            Messages.Add(aMessage.Text)
        End Sub
    End Class

    ' The protocol classes that a bus plug-in derives from the Zenvitec command database, here
    ' with the one type name of the HART database beyond the common ones (a 3-byte date).
    Private Class CTestCommandTable
        Inherits CZenvitecCommandTable
        ''' <summary>
        ''' Public constructor for the whole command database; the protected one below builds the
        ''' instance for a single table.
        ''' </summary>
        Public Sub New(ByVal aDatabase As CZenvitecDatabase)
            MyBase.New(aDatabase)
        End Sub
        Protected Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable)
            MyBase.New(aDatabase, aTable)
        End Sub
        ''' <summary>
        ''' Overrides the factory so each table instance built from the database is again a
        ''' CTestCommandTable and keeps this class's behaviour.
        ''' </summary>
        Protected Overrides Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable) As CZenvitecCommandTable
            Return New CTestCommandTable(aDatabase, aTable)
        End Function
    End Class

    Private Class CTestCommandDesc
        Inherits CZenvitecCommandDesc
        ''' <summary>
        ''' The one type name of the HART command database that the common type table lacks.
        ''' </summary>
        Private Const HART_DATE As String = "HART_DATE"
        Public Sub New(ByVal aDatabase As CZenvitecDatabase)
            MyBase.New(aDatabase)
        End Sub
        Protected Overrides ReadOnly Property TypeTable() As TTypeTableItem()
            Get
                ' Copies the base entries before appending, so every common type stays known and
                ' HART_DATE is added as a time-of-day type.
                Dim aTable As New List(Of TTypeTableItem)(MyBase.TypeTable)
                aTable.Add(New TTypeTableItem(HART_DATE, CCommandDataType.eDataType.eTimeOfDay))
                Return aTable.ToArray()
            End Get
        End Property
        ''' <summary>
        ''' Only the exact name HART_DATE is a date; every other type name gives False.
        ''' </summary>
        Protected Overrides Function IsDate(ByVal astrDataType As String) As Boolean
            Return astrDataType = HART_DATE
        End Function
        ''' <summary>
        ''' A date takes 3 bytes; every other type name gives -1. With this, command 13's response
        ''' adds up to 6 + 12 + 3 = 21 bytes, as DataTypes_GiveTheResponseLengthOfACommand checks.
        ''' </summary>
        Protected Overrides Function GetSizeOf(ByVal astrDataType As String) As Integer
            If IsDate(astrDataType) Then Return 3
            Return -1
        End Function
        ''' <summary>
        ''' The table is built over the same database that was given to the constructor.
        ''' </summary>
        Public Overrides Function GetCommandTable() As CZenvitecCommandTable
            Return New CTestCommandTable(m_Database)
        End Function
    End Class

    ''' <summary>
    ''' Communication base that puts the test's command table and command description on top of the
    ''' opened model database.
    ''' </summary>
    Private Class CTestCommunicationBase
        Inherits CZenvitecCommunicationBase
        Public Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)
            MyBase.New(aDatabase, astrFileName, astrProtocol)
        End Sub
        Public Overrides Function CreateCommandTable() As CCommandTable
            ' Both factories build on the database of the model database passed in, so tables,
            ' descriptions and the model read the same files.
            Return New CTestCommandTable(m_ModelDatabase.Database)
        End Function
        Public Overrides Function CreateCommandDesc() As CCommandDesc
            Return New CTestCommandDesc(m_ModelDatabase.Database)
        End Function
        ''' <summary>
        ''' Always reports False; this base offers no direct read and write of its own.
        ''' </summary>
        Public Overrides ReadOnly Property IsSupportReadWrite() As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Opens the model database of the shipped DTM at the given device version, with dictionary
    ''' DTMDataModel over DTMCommon in LCID 1033 (English).
    ''' </summary>
    Private Shared Function OpenModelDatabase(ByVal astrVersion As String, ByVal aLog As IEventLog) As CZenvitecModelDatabase
        Dim aModelDatabase As New CZenvitecModelDatabase(InstallationPath(), "XMLData/DTMDataModel.xml", _
            New CVersionDesc(astrVersion, 0, 0, String.Empty), New CDictionaryDesc("DTMDataModel", "DTMCommon", 1033), aLog)
        ' Opened here so every caller gets a ready database; the communication base is built on
        ' top of it.
        aModelDatabase.Open()
        Return aModelDatabase
    End Function

    Private Shared Function CreateModule(ByRef aComBase As CTestCommunicationBase) As CZenvitecCommunicationModule
        Dim aLog As New CListEventLog
        Dim aModelDatabase As CZenvitecModelDatabase = OpenModelDatabase("1.0", aLog)
        ' Opens the HART command database under protocol "_SDC_HART"; the base must be opened
        ' before the module is created from it.
        aComBase = New CTestCommunicationBase(aModelDatabase, "XMLData/DTMCommands.xml", "_SDC_HART")
        Assert.True(aComBase.Open())
        ' The shared Create makes the module with the log; the instance Create then loads the
        ' commands from the opened base.
        Dim aModule As CZenvitecCommunicationModule = CZenvitecCommunicationModule.Create(aLog)
        ' A failure shows every logged message joined by "; " in the assertion text.
        Assert.True(aModule.Create(aComBase), String.Join("; ", aLog.Messages))
        Return aModule
    End Function

    ''' <summary>
    ''' Turns server keys into the transaction id list the module expects, one entry per key, each
    ''' added with True.
    ''' </summary>
    Private Shared Function TransIds(ByVal ParamArray astrKeys() As String) As CProcessTransIdList
        Dim aList As New CProcessTransIdList
        For Each strKey As String In astrKeys
            aList.Add(CSDCTransId.CreateFromServerKey(strKey), True)
        Next
        Return aList
    End Function

    ''' <summary>
    ''' Sorts the ids so the result does not depend on the order the module returns commands in;
    ''' commands with ids 6 and 2 give "2,6". An empty list gives a zero-length array and an empty
    ''' string.
    ''' </summary>
    Private Shared Function CommandIds(ByVal aCommands As CCommandList) As String
        Dim astrIds(aCommands.Count - 1) As String
        For nCmd As Integer = 0 To aCommands.Count - 1
            astrIds(nCmd) = aCommands(nCmd).ID
        Next
        Array.Sort(astrIds)
        Return String.Join(",", astrIds)
    End Function

    <Fact>
    Public Sub CommandOptimisation_ReadsWithTheFewestCommands()
        Dim aComBase As CTestCommunicationBase = Nothing
        Dim aModule As CZenvitecCommunicationModule = CreateModule(aComBase)

        ' Command 15 alone carries the unit and the damping; command 1 would add a second one.
        Assert.Equal("6", CommandIds(aModule.GetCommands(TransIds("PV_UNIT", "DAMPING"), CCommand.eType.ctRead)))
        ' The primary variable needs command 1 (or 3); the unit rides along.
        Assert.Equal("2,6", CommandIds(aModule.GetCommands(TransIds("PV", "PV_UNIT", "DAMPING"), CCommand.eType.ctRead)))
        ' Writing the message uses command 17.
        Assert.Equal("8", CommandIds(aModule.GetCommands(TransIds("MESSAGE"), CCommand.eType.ctWrite)))
    End Sub

    <Fact>
    Public Sub WriteOfOneRangeValue_ReadsTheOtherParametersOfItsCommandFirst()
        Dim aComBase As CTestCommunicationBase = Nothing
        Dim aModule As CZenvitecCommunicationModule = CreateModule(aComBase)
        ' Writing only the upper range value still chooses the whole command with id 12.
        Dim aWrite As CCommandList = aModule.GetCommands(TransIds("PV_URV"), CCommand.eType.ctWrite)
        Assert.Equal("12", CommandIds(aWrite))

        ' Command 35 also writes the unit and the lower range value, which command 15 reads.
        Dim aReads As CCommandList = aModule.GetNotRequested(aWrite(0), TransIds("PV_URV"))
        Assert.Equal("6", CommandIds(aReads))
    End Sub

    <Fact>
    Public Sub DataTypes_GiveTheResponseLengthOfACommand()
        Dim aComBase As CTestCommunicationBase = Nothing
        Dim aModule As CZenvitecCommunicationModule = CreateModule(aComBase)
        ' Command 13: packed tag (6), packed descriptor (12) and date (3).
        Dim aCommand As CCommand = aModule.GetCommands(TransIds("TAG"), CCommand.eType.ctRead)(0)
        ' Exactly 21 bytes pass and one byte fewer fails, so the response length comes from the
        ' summed sizes of the data types.
        Assert.True(aCommand.IsValidSize(False, 21))
        Assert.False(aCommand.IsValidSize(False, 20))
        ' Command 0: nine single bytes and the 3-byte device ID.
        aCommand = aModule.GetCommands(TransIds("DEVICE_ID"), CCommand.eType.ctRead)(0)
        ' Nine 1-byte fields plus the 3-byte device ID give 12 bytes.
        Assert.True(aCommand.IsValidSize(False, 12))
    End Sub

    <Fact>
    Public Sub ResponseCodes_AreClassifiedAndFollowTheLanguage()
        Dim aComBase As CTestCommunicationBase = Nothing
        Dim aModule As CZenvitecCommunicationModule = CreateModule(aComBase)
        Dim aCommand As CZenvitecCommand = CType(aModule.GetCommands(TransIds("MESSAGE"), CCommand.eType.ctWrite)(0), CZenvitecCommand)

        ' Response code 7 counts as failed and carries a text; code 0 counts as success.
        Dim aCode As CResponseCode = aCommand.ResponseCodes.GetResponseCode(New Byte() {7})
        Assert.True(aCode.IsFailed)
        Assert.Equal("In write protect mode", aCode.ErrorText)
        Assert.False(aCommand.ResponseCodes.GetResponseCode(New Byte() {0}).IsFailed)

        ' The language is switched on the communication base, then its table goes to the module;
        ' the command fetched before the switch answers in German afterwards, so texts are read at
        ' call time.
        Assert.True(aComBase.OpenLanguage("deu"))
        aModule.SetLanguage(aComBase.LanguageTable)
        Assert.Equal("Im Schreibschutz", aCommand.ResponseCodes.GetResponseCode(New Byte() {7}).ErrorText)
    End Sub

    Private Shared Function CreateModelBase(ByVal astrVersion As String, ByVal anLCID As Integer) As CZenvitecModelBase
        ' The creators for protocol "HART": a lambda that builds the test communication base, the
        ' module's shared Create as module factory, and Nothing for the other two.
        Dim aCreators As New CZenvitecModelBase.TCreators("HART", _
            Function(aDatabase As CZenvitecModelDatabase, astrFileName As String, astrProtocol As String) New CTestCommunicationBase(aDatabase, astrFileName, astrProtocol), _
            AddressOf CZenvitecCommunicationModule.Create, Nothing, Nothing)
        Return New CZenvitecModelBase(InstallationPath(), "XMLData/DTMDataModel.xml", New CVersionDesc(astrVersion, 0, 0, String.Empty), _
                                      anLCID, New CListEventLog, aCreators)
    End Function

    <Fact>
    Public Sub ModelBase_OpensTheDeviceVersionWithItsGroupsAndParameters()
        ' The shipped database has no device version 2.0, so Open fails.
        Assert.False(CreateModelBase("2.0", 1033).Open())

        Dim aModelBase As CZenvitecModelBase = CreateModelBase("1.0", 1033)
        ' Version 1.0 is in the shipped database and opens.
        Assert.True(aModelBase.Open())
        ' The five directories of the device, the six of the calibration methods and the generated main directory.
        Dim aGroups As LANTAVIA.Libraries.ProcessModel.CProcessGroupTable = aModelBase.GetGroupTable()
        ' The group table must be opened before GroupCount is read.
        Assert.True(aGroups.Open())
        Assert.Equal(18, aGroups.GroupCount)
        ' The HART universal parameters of the device block and the five of the calibration commands.
        Dim aBlock As CProcessBlockDesc = aModelBase.CreateBlockDesc()
        ' The block description must be opened on "_PARAMETER" before its tags are counted or
        ' looked up.
        Assert.True(aBlock.Open("_PARAMETER"))
        Assert.Equal(22, aBlock.TagCount)
        ' PV_URV can be read and written, which is why a write command exists for it.
        Assert.Equal("RW", aBlock.GetTagDesc("PV_URV").TagModeStr)
    End Sub

    <Fact>
    Public Sub ModelBase_OpensTheProtocolsCommandDatabaseAndSwitchesLanguage()
        Dim aModelBase As CZenvitecModelBase = CreateModelBase("1.0", 1033)
        Assert.True(aModelBase.Open())
        ' LCID 1033 gives the English texts.
        Assert.Equal("Identification", aModelBase.LanguageTable.GetText("DIR_IDENT"))

        ' The model base creates both the communication base and the module through the creators
        ' it was given, and the module is then created on that base.
        Dim aComBase As CCommunicationBase = aModelBase.CreateCommunicationBase()
        Assert.NotNull(aComBase)
        Dim aModule As CZenvitecCommunicationModule = CType(aModelBase.CreateCommunicationModule(), CZenvitecCommunicationModule)
        Assert.True(aModule.Create(aComBase))
        Dim aCommand As CZenvitecCommand = CType(aModule.GetCommands(TransIds("DAMPING"), CCommand.eType.ctWrite)(0), CZenvitecCommand)
        Assert.Equal("Set to nearest possible value", aCommand.ResponseCodes.GetResponseCode(New Byte() {8}).ErrorText)

        ' Switching the model base's language reaches the response codes of a command made before
        ' the switch, so the module and the model base share the language table.
        Assert.True(aModelBase.OpenLanguage("deu"))
        Assert.Equal("Identifikation", aModelBase.LanguageTable.GetText("DIR_IDENT"))
        Assert.Equal("Auf nächstmöglichen Wert gesetzt", aCommand.ResponseCodes.GetResponseCode(New Byte() {8}).ErrorText)
    End Sub

    ''' <summary>The HART plug-in's factory and the command module it opens on the shipped database.</summary>
    Private Shared Function HartModule(ByRef aFactory As CDtmProtocolFactory) As CCommunicationModule
        ' The factory is chosen by the HART bus category id, the same value as the HART constant
        ' of CShippedDtm.
        aFactory = CDtmDefaultProtocolFactory.CreateMatchingProtocolFactory("036D1498-387B-11D4-86E1-00E0987270B9")
        ' The database creators come from the plug-in's factory instead of the test classes, so
        ' the real HART command classes decode and encode the bytes.
        Dim aModelBase As New CZenvitecModelBase(InstallationPath(), "XMLData/DTMDataModel.xml", New CVersionDesc("1.0", 0, 0, String.Empty), 1033, New CListEventLog, aFactory.GetDatabaseCreators())
        Assert.True(aModelBase.Open())
        Dim aModule As CCommunicationModule = aModelBase.CreateCommunicationModule()
        ' The module is created on the communication base of the same model base, so both use one
        ' opened database.
        Assert.True(aModule.Create(aModelBase.CreateCommunicationBase()))
        Return aModule
    End Function

    <Fact>
    Public Sub ResponseBytes_AreDecodedIntoTheParametersByTheirDataTypes()
        Dim aFactory As CDtmProtocolFactory = Nothing
        Dim aModule As CCommunicationModule = HartModule(aFactory)
        Dim aCommand As CCommand = aModule.GetCommands(TransIds("TAG"), CCommand.eType.ctRead)(0)
        ' Command 13: tag "PT-101" and a blank descriptor in packed ASCII, the date 05.03.2024.
        Dim aResponse As New CCommHartPacket
        ' The command number matches command 13, which the module chose for reading TAG.
        aResponse.CommandNumber = 13
        aResponse.CommData = New CRTByteStream()
        ' 21 data bytes, the length command 13 accepts as checked in
        ' DataTypes_GiveTheResponseLengthOfACommand.
        aResponse.CommData.Bytes = New Byte() {&H41, &H4B, &H71, &HC3, &H18, &H20, _
            &H82, &H8, &H20, &H82, &H8, &H20, &H82, &H8, &H20, &H82, &H8, &H20, 5, 3, 124}
        Dim aContext As New CRTContext
        ' The command object from the factory decodes the response into the command's values;
        ' False here and True in the write test.
        Assert.True(aFactory.CreateCommandObject(aCommand, False, aContext, Nothing).EvaluateTransactionResponse(aContext, aResponse, False))
        Dim aValue As Object = Nothing
        ' aValue is reused for each GetValue call and holds the decoded value of the named server
        ' key.
        aCommand.GetValue(aCommand.FindServerKey("TAG")).GetValue(aValue)
        Assert.Equal("PT-101", aValue)
        aCommand.GetValue(aCommand.FindServerKey("DESCRIPTOR")).GetValue(aValue)
        Assert.Equal("", aValue)
        aCommand.GetValue(aCommand.FindServerKey("DATE")).GetValue(aValue)
        Assert.Equal("05.03.2024", aValue)
    End Sub

    <Fact>
    Public Sub ParameterValues_AreEncodedIntoTheWriteRequest()
        Dim aFactory As CDtmProtocolFactory = Nothing
        Dim aModule As CCommunicationModule = HartModule(aFactory)
        Dim aCommand As CCommand = aModule.GetCommands(TransIds("PV_URV"), CCommand.eType.ctWrite)(0)
        ' All three values that command 35 sends are set, not only PV_URV, since the request
        ' carries the unit and both range values.
        aCommand.SetValue(aCommand.FindServerKey("PV_UNIT"), New CProcessValue(12, TypeCode.Int32))
        aCommand.SetValue(aCommand.FindServerKey("PV_URV"), New CProcessValue(300.0, TypeCode.Single))
        aCommand.SetValue(aCommand.FindServerKey("PV_LRV"), New CProcessValue(-10.0, TypeCode.Single))
        Dim aRequest As New CCommHartPacket
        Dim aContext As New CRTContext
        ' Building the request fills both the command number and the data bytes of the packet.
        Assert.True(aFactory.CreateCommandObject(aCommand, True, aContext, Nothing).BuildTransactionRequest(aContext, aRequest, True))
        ' Command 35: the unit byte, then both range values as IEEE floats, most significant byte first.
        Assert.Equal(CByte(35), aRequest.CommandNumber)
        ' 9 bytes: 1 unit byte plus two 4-byte floats.
        Assert.Equal(New Byte() {12, &H43, &H96, 0, 0, &HC1, &H20, 0, 0}, aRequest.CommData.Bytes)
    End Sub

End Class
