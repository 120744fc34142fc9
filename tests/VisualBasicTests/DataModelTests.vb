Imports System.IO
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.PrivateFunctions
Imports Xunit

''' <summary>
''' A private function that the test database's function table names (ID SCALE).
''' </summary>
Public Class PrivateFunctionSamples
    ''' <summary>
    ''' Reads only the first argument and doubles it as Double: 21 gives 42, 7.5 gives 15 and -1
    ''' gives -2, as the tests below check.
    ''' </summary>
    Public Shared Function Scale(ByVal aArgs() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Double
        Return aArgs(0).DoubleValue * 2
    End Function
End Class

''' <summary>
''' Tests of the data model over the sample database Data/DataModel/Device.xml in the project
''' folder.
''' </summary>
Public Class DataModelTests

    ''' <summary>
    ''' Keeps what the data model reports.
    ''' </summary>
    Private Class CListEventLog
        Implements IEventLog
        ''' <summary>
        ''' Keeps each reported message text in order, so tests can compare whole lists or the last
        ''' entry.
        ''' </summary>
        Public ReadOnly Messages As New List(Of String)
        Public Sub Report(ByVal aMessage As CEventMessage) Implements IEventLog.Report
            Messages.Add(aMessage.Text)
        End Sub
    End Class

    ''' <summary>
    ''' Application environment whose AppPath is fixed when it is built. Clone returns the same
    ''' instance, so every clone shares that path.
    ''' </summary>
    Private Class CTestEnvironment
        Inherits CAppEnvironment
        Private m_strAppPath As String
        Public Sub New(ByVal astrAppPath As String)
            m_strAppPath = astrAppPath
        End Sub
        Public Overrides ReadOnly Property AppPath() As String
            Get
                Return m_strAppPath
            End Get
        End Property
        Public Overrides Function Clone(ByVal aServer As ICommunication) As CAppEnvironment
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Global data for test parameters: the given environment and one call context made per
    ''' instance. History and parameter notification are Nothing, and both tolerances are
    ''' CProcessTag.cInterval.
    ''' </summary>
    Private Class CTestGlobalData
        Implements IMirrorGlobalData
        Private m_Environment As CAppEnvironment
        Private m_CallContext As New CCallContext
        Public Sub New(ByVal aEnvironment As CAppEnvironment)
            m_Environment = aEnvironment
        End Sub
        Public ReadOnly Property CallContext() As CCallContext Implements IMirrorGlobalData.CallContext
            Get
                Return m_CallContext
            End Get
        End Property
        Public ReadOnly Property Environment() As CAppEnvironment Implements IMirrorGlobalData.Environment
            Get
                Return m_Environment
            End Get
        End Property
        Public ReadOnly Property ParamHistory() As IProcessHistory Implements IMirrorGlobalData.ParamHistory
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ParameterNotify() As IParameterNotify Implements IMirrorGlobalData.ParameterNotify
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property ValueTolerance() As LANTAVIA.Libraries.Core.CValueInterval Implements IProcessMirrorGlobalData.ValueTolerance
            Get
                Return CProcessTag.cInterval
            End Get
        End Property
        Public ReadOnly Property RangeTolerance() As LANTAVIA.Libraries.Core.CValueInterval Implements IProcessMirrorGlobalData.RangeTolerance
            Get
                Return CProcessTag.cInterval
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Makes the CParameter constructor available to the tests.
    ''' </summary>
    Private Class CTestParameter
        Inherits CParameter
        Public Sub New(ByVal astrName As String, ByVal aType As TypeCode, ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New(astrName, aType, aGlobalData)
        End Sub
    End Class

    ''' <summary>
    ''' Block whose process key has an empty first part and the block name as both other parts.
    ''' </summary>
    Private Class CTestBlock
        Inherits CBlock
        Public Sub New(ByVal astrName As String, ByVal aGlobalData As IMirrorGlobalData)
            MyBase.New(aGlobalData)
            ' m_Key is set after the base constructor, since the base only receives the global
            ' data.
            m_Key = New CProcessKey(String.Empty, astrName, astrName)
        End Sub
        Public Function AddParameter(ByVal astrName As String, ByVal aType As TypeCode) As CParameter
            ' Goes through CreateTag, so the tag is a CTestParameter sharing the block's global
            ' data, and then adds it to Tags.
            Dim oParam As CParameter = CType(CreateTag(astrName, aType), CParameter)
            Tags.Add(oParam)
            Return oParam
        End Function
        Protected Overrides Function CreateTag(ByVal astrName As String, ByVal aType As TypeCode) As CProcessTag
            Return New CTestParameter(astrName, aType, m_GlobalData)
        End Function
        ''' <summary>
        ''' Returns Me, so a clone is the same block with the same parameters.
        ''' </summary>
        Public Overrides Function SelfClone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As LANTAVIA.Libraries.Core.ICloneSource
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Climbs from the assembly's folder until one contains Data/DataModel. If none does, sDir ends
    ''' as Nothing and Path.Combine throws ArgumentNullException.
    ''' </summary>
    Private Shared ReadOnly Property DataDir() As String
        Get
            ' bin/Debug beside the project; the data stays in the project folder.
            Dim sDir As String = Path.GetDirectoryName(GetType(DataModelTests).Assembly.Location)
            Do While sDir IsNot Nothing AndAlso Not Directory.Exists(Path.Combine(sDir, "Data", "DataModel"))
                sDir = Path.GetDirectoryName(sDir)
            Loop
            Return Path.Combine(sDir, "Data", "DataModel")
        End Get
    End Property

    <Fact>
    Public Sub DatabaseOpensTablesSortedByIdLogsADuplicateAndSelectsJoinsAndSorts()
        Dim oLog As New CListEventLog
        ' The database's name comes from the file, as the next assertion shows.
        Dim oDatabase As New CZenvitecDatabase(Path.Combine(DataDir, "Device.xml"), oLog)
        Assert.True(oDatabase.Open())
        Assert.Equal("Device", oDatabase.Name)

        Dim oValues As New CZenvitecTable
        Assert.True(oValues.Open(oDatabase, "VALUES"))
        ' 12, 3, 7, 7 sort as numbers; the second 7 is reported and kept
        Assert.Equal(New String() {"3", "7", "7", "12"}, Enumerable.Range(0, oValues.RowCount).Select(Function(i) oValues.GetID(i)).ToArray())
        ' The duplicate is reported once, naming the ID, the table and the database.
        Assert.Equal(New String() {"Double defined ID 7 in table VALUES of database Device"}, oLog.Messages.ToArray())
        ' as a collection the doubled ID keeps its first row
        Assert.Equal("Pressure", oValues.ToCollection("ID", "Name")("7"))

        Dim oUnits As New CZenvitecTable
        Assert.True(oUnits.Open(oDatabase, "UNITS"))
        ' Selects the rows whose Unit is U2; the empty second argument is passed as is.
        Dim oSelected As CDatabaseTable = oValues.Select(New CSelectEqual("Unit", "U2"), String.Empty)
        ' Joins each selected row to the UNITS row whose ID equals its Unit and brings over only
        ' the Symbol column.
        Dim oJoined As CDatabaseTable = oSelected.Join(oUnits, "Unit", "ID", New String() {"Symbol"})
        ' Sorting by Name fixes the row order, so Flow is row 0 and Level row 1.
        oJoined.Sort("Name", ISortAndSearch.eSort.ASCENDING)
        Assert.Equal(2, oJoined.RowCount)
        Assert.Equal("Flow|m3/h", oJoined.GetItemString(0, "Name") & "|" & oJoined.GetItemString(0, "Symbol"))
        Assert.Equal("Level|m3/h", oJoined.GetItemString(1, "Name") & "|" & oJoined.GetItemString(1, "Symbol"))

        ' a database saved to a folder that is gone reports that it was not written
        Dim strDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        ' A copy in a fresh temporary folder lets Save run without writing over the project's
        ' data.
        Directory.CreateDirectory(strDir)
        File.Copy(Path.Combine(DataDir, "Device.xml"), Path.Combine(strDir, "Device.xml"))
        Dim oCopy As New CZenvitecDatabase(Path.Combine(strDir, "Device.xml"), oLog)
        Assert.True(oCopy.Open())
        Assert.True(oCopy.Save())
        Directory.Delete(strDir, True)
        ' Once the folder is deleted the same database cannot save and returns False.
        Assert.False(oCopy.Save())
    End Sub

    <Fact>
    Public Sub MainTableEntriesKeepTheFirstRowOfATypeGivenTwice()
        ' Opened for device version 1.0, manufacturer 17 and device type 42.
        Dim oDatabase As New CZenvitecDatabase(Path.Combine(DataDir, "Device.xml"), New CVersionDesc("1.0", 17, 42, ""), New CListEventLog)
        Assert.True(oDatabase.Open())
        Dim oMainTable As New CZenvitecMainTable
        Assert.True(oMainTable.Open(oDatabase))
        ' the main table's dependences as the parser hands them on, one setting in two rows
        Dim oDepends As New CZenvitecDependTable
        ' Three rows with the columns Type and Name.
        oDepends.Create(3, New String() {"Type", "Name"})
        Dim astrRows()() As String = {New String() {"PROTOCOL", "HART"}, New String() {"KEEP_CYCLING", "True"}, New String() {"KEEP_CYCLING", "False"}}
        For nRow As Integer = 0 To astrRows.Length - 1
            oDepends.SetDepend(nRow, 0, New CConstDepend(astrRows(nRow)(0)))
            oDepends.SetDepend(nRow, 1, New CConstDepend(astrRows(nRow)(1)))
        Next
        ' GetAllItems gives a hashtable keyed by the Type column; with KEEP_CYCLING in two rows
        ' the first row's "True" stays.
        Dim oEntries As Hashtable = CMainDependTable.Create(oDepends, oMainTable).GetAllItems(True)
        Assert.Equal("HART", oEntries("PROTOCOL"))
        Assert.Equal("True", oEntries("KEEP_CYCLING"))
    End Sub

    <Fact>
    Public Sub ParameterArgumentFlagsSetBackBeforeDetachLeaveTheParameterUnchanged()
        Dim oParam As New CTestParameter("FLOW", TypeCode.Double, New CTestGlobalData(New CTestEnvironment(DataDir)))
        ' The original flags, to compare against after the argument is detached.
        Dim eFlags As TParameterFlags = oParam.ArgProperties.ParameterFlags
        ' a private function changes the flags of its argument and sets them back
        Dim oArg As New CParamArgument(oParam)
        oArg.Attach(0)
        ' Xor flips only the pfLocked bit; the next line sets the flags back to the original
        ' value.
        oArg.ParameterFlags = eFlags Xor TParameterFlags.pfLocked
        oArg.ParameterFlags = eFlags
        Assert.Equal(eFlags, oArg.ParameterFlags)
        ' Detaching writes the argument's flags back; since they equal the original ones, the
        ' parameter is left as it was.
        oArg.Detach(CPrivateFunction.GLOBALCLIENT)
        Assert.Equal(eFlags, oParam.ArgProperties.ParameterFlags)
    End Sub

    <Fact>
    Public Sub DatabaseOfAnotherDeviceVersionDoesNotOpen()
        Dim oLog As New CListEventLog
        ' The same file opens for version 1.0 and fails for 2.0, and the failure's message is the
        ' last one logged.
        Assert.True(New CZenvitecDatabase(Path.Combine(DataDir, "Device.xml"), New CVersionDesc("1.0", 17, 42, ""), oLog).Open())
        Assert.False(New CZenvitecDatabase(Path.Combine(DataDir, "Device.xml"), New CVersionDesc("2.0", 17, 42, ""), oLog).Open())
        Assert.Equal("Version 2.0: (manufacture=17, device type=42, subdevice type=) not found", oLog.Messages.Last())
    End Sub

    <Fact>
    Public Sub GroupDescriptionListsTheItemsOfATreeGroupInSortOrder()
        Dim oDatabase As New CZenvitecDatabase(Path.Combine(DataDir, "Device.xml"), New CVersionDesc("1.0", 17, 42, ""), New CListEventLog)
        Assert.True(oDatabase.Open())
        ' The main group must exist before the joined tree table over "_PARAMETER" can be created.
        Assert.True(oDatabase.CreateMainGroup(New CMainBlockDesc))
        Assert.NotNull(CZenvitecJoinedTreeTable.Create(oDatabase, New String() {"_PARAMETER"}))

        Dim oGroup As New CZenvitecGroupDesc(oDatabase)
        ' Row 1 of the tree is a group named "Main".
        Assert.True(oGroup.Open("1"))
        Assert.Equal("Main", oGroup.GroupName)
        ' Items come in sort order, not by ID: 3, 4, then 2, each as ID, name and type.
        Assert.Equal(New String() {"3:S1:_SEPARATOR", "4:P1:_PARAMETER", "2:P2:_PARAMETER"},
                     Enumerable.Range(0, oGroup.ItemCount).Select(Function(i) oGroup.ItemID(i) & ":" & oGroup.ItemName(i) & ":" & oGroup.ItemType(i)).ToArray())
        ' Item 1 has its own LOCKED access class, 2, while the group's own class is 3.
        Assert.Equal("2", oGroup.GetItemAccessClass(1, "LOCKED"))
        Assert.Equal("3", oGroup.GetAccessClass("LOCKED"))
        Assert.Equal("5", oGroup.GetGroupID(0))
        ' the group's row in the tree, the position among the items, 0
        Assert.Equal(New Integer() {0, 1, 0}, oGroup.UploadOrder("P1"))
        ' a parameter row is no group
        Assert.False(oGroup.Open("2"))
    End Sub

    <Fact>
    Public Sub DictionaryFindsTextsInTheChosenLanguageAndFallsBackToTheApplicationTexts()
        Dim oLog As New CListEventLog
        ' No device version is given; the device dictionary "Device" is backed by the application
        ' dictionary "App" in LCID 1033.
        Dim oModel As New CZenvitecModelDatabase(DataDir, "Device.xml", Nothing, New CDictionaryDesc("Device", "App", 1033), oLog)
        Assert.True(oModel.Open())
        Dim oTexts As LANTAVIA.Libraries.Core.CLanguageTable = oModel.LanguageTable
        Assert.Equal("Temperature", oTexts.GetText("TEMP"))
        ' not in the device texts: taken from the application texts
        Assert.Equal("Accept", oTexts.GetTextFromFirst("OK"))
        ' An unknown key gives "?" before the key and is logged with "$" before the key: NONE
        ' gives "?NONE".
        Assert.Equal("?NONE", oTexts.GetText("NONE"))
        Assert.Equal("language key $NONE not found", oLog.Messages.Last())

        ' Switching to "deu" changes the table fetched before the switch, so oTexts answers in
        ' German afterwards.
        Assert.True(oModel.OpenLanguage("deu"))
        Assert.Equal("Temperatur", oTexts.GetText("TEMP"))
        Assert.Equal("Annehmen", oTexts.GetTextFromFirst("OK"))

        ' device texts without application texts still tell their language
        Dim oDevice As New CZenvitecModelDatabase(DataDir, "Device.xml", Nothing, New CDictionaryDesc("Device", "eng"), oLog)
        Assert.True(oDevice.Open())
        Assert.Equal("eng", oDevice.LanguageId)
    End Sub

    <Fact>
    Public Sub ParameterValueIsConvertedFromRawAndDisplayedThroughItsEditFormat()
        Dim oGlobal As New CTestGlobalData(New CTestEnvironment(DataDir))
        Dim oParam As New CTestParameter("FLOW", TypeCode.Double, oGlobal)
        ' Stores the raw value 1234.
        Assert.True(oParam.SetValue(New CProcessValue(1234.0, TypeCode.Double), False))
        ' the Edit column holds the printf format and the precision
        Dim strFormat As String = String.Empty
        ' The part after the comma is returned as the precision 0.01; the format part before it is
        ' returned in strFormat.
        Assert.Equal(0.01, CZenvitecParameterTable.ParseValuePrecision("%.2f,0.01", strFormat))
        Dim oClass As New CParamValueClass(oParam, "PARAMCLASS", New CConstDepend(strFormat), New CConstDepend(0.1))
        ' raw 1234 scaled by the conversion factor 0.1
        Assert.Equal("123.40", oClass.Format(oParam))
        ' and a displayed 50 back to raw
        Assert.Equal("500", oClass.Parse("50", oParam).ToString())
        ' an integer parameter keeps the fraction of its scaled display value
        Dim oCount As New CTestParameter("COUNT", TypeCode.Int32, oGlobal)
        Assert.True(oCount.SetValue(New CProcessValue(1234, TypeCode.Int32), False))
        ' The Int32 value 1234 is scaled like the Double: 1234 × 0.1 = 123.4 and shown as
        ' "123.40".
        Assert.Equal("123.40", New CParamValueClass(oCount, "PARAMCLASS", New CConstDepend(strFormat), New CConstDepend(0.1)).Format(oCount))
        ' a class without an edit depend shows the scaled value unformatted
        Assert.Equal((123.4).ToString(), New CParamValueClass(oParam, "PARAMCLASS", Nothing, New CConstDepend(0.1)).Format(oParam))
    End Sub

    <Fact>
    Public Sub DependParserEvaluatesExpressionsOverTheParametersOfABlock()
        Dim oLog As New CListEventLog
        ' The parser reads the depend expressions of Device.xml at version 1.0, manufacturer 17,
        ' device type 42.
        Dim oParser As CZenvitecDependParser = CreateParser(oLog)
        Dim oBlock As New CTestBlock("BLOCK", New CTestGlobalData(New CTestEnvironment(DataDir)))
        Dim oP1 As CParameter = oBlock.AddParameter("P1", TypeCode.Double)
        oBlock.AddParameter("P2", TypeCode.Double)
        oBlock.AddParameter("P3", TypeCode.Double)

        ' Parses the expressions of the block's parameters into a table with one row per parameter
        ' and a Default column.
        Dim oDepends As CZenvitecDependTable = oParser.ParseBlock(oBlock)
        Assert.NotNull(oDepends)
        ' P1 is set after parsing, so the depends look up P1's value when they are read.
        Assert.True(oP1.SetValue(New CProcessValue(7.5, TypeCode.Double), False))
        ' a constant, a reference to P1 and a private function called with P1
        Assert.Equal("5", oDepends.GetDepend(0, "Default").Value.ToString())
        Assert.Equal("7.5", oDepends.GetDepend(1, "Default").Value.ToString())
        ' SCALE doubles P1: 7.5 × 2 = 15.
        Assert.Equal("15", oDepends.GetDepend(2, "Default").Value.ToString())
        ' the function follows the parameter
        Assert.True(oP1.SetValue(New CProcessValue(-1.0, TypeCode.Double), False))
        ' -1 × 2 = -2, read again after P1 changed.
        Assert.Equal("-2", oDepends.GetDepend(2, "Default").Value.ToString())
    End Sub

    Private Function CreateParser(ByVal aLog As IEventLog) As CZenvitecDependParser
        ' No dictionary is given; only the device version is checked on Open.
        Dim oModel As New CZenvitecModelDatabase(DataDir, "Device.xml", New CVersionDesc("1.0", 17, 42, ""), Nothing, aLog)
        Assert.True(oModel.Open())
        Dim oParser As New CZenvitecDependParser(oModel, aLog)
        ' The parser's environment uses the assembly's folder as AppPath.
        Dim oGlobal As New CTestGlobalData(New CTestEnvironment(Path.GetDirectoryName(GetType(DataModelTests).Assembly.Location)))
        ' Three Nothing arguments and the test global data; the parser must be created before it
        ' parses a block or a private function.
        oParser.Create(Nothing, Nothing, Nothing, oGlobal)
        Return oParser
    End Function

    <Fact>
    Public Sub PrivateFunctionOfTheFunctionTableIsLoadedAndInvoked()
        Dim oLog As New CListEventLog
        Dim oParser As CZenvitecDependParser = CreateParser(oLog)
        Dim oEnvironment As New CTestEnvironment(DataDir)

        Dim oScale As New CPrivateFunction(oLog)
        ' SCALE is found in the function table and returns Double, so Parse succeeds.
        Assert.True(oScale.Parse(oParser, "SCALE", String.Empty, TypeCode.Double))
        ' One value argument of 21 gives 42.
        Dim oResult As CProcessValue = oScale.Execute(New IFunctionArgument() {New CValueArgument(New CProcessValue(21.0, TypeCode.Double))}, oEnvironment)
        Assert.Equal("42", oResult.ToString())

        ' the function exists but returns another type than asked for
        Dim oWrongType As New CPrivateFunction(oLog)
        ' The same function asked for String fails to parse and cannot be executed as String.
        Assert.False(oWrongType.Parse(oParser, "SCALE", String.Empty, TypeCode.String))
        Assert.False(oWrongType.IsExecutable(TypeCode.String))

        ' the assembly named in the table does not exist: nothing to call, an empty result
        Dim oLost As New CPrivateFunction(oLog)
        Assert.False(oLost.Parse(oParser, "LOST", String.Empty, TypeCode.Double))
        ' Execute still returns a value for a function that failed to parse, and that value is
        ' empty.
        Assert.True(oLost.Execute(New IFunctionArgument() {}, oEnvironment).IsEmpty)
    End Sub

    <Fact>
    Public Sub SeparatorArgumentSetBackToTheSeparatorsFlagsLeavesTheSeparatorOnDetach()
        Dim oSeparator As New CSeparator("S1")
        Dim oArg As New CSeparatorArgument(oSeparator)
        ' The separator's flags at the start, to set back before detaching.
        Dim nFlags As MIDETRA.DTM.PrivateFunctions.TSeparatorFlags = oArg.SeparatorFlags
        ' a private function hides the separator and then shows it again
        oArg.SeparatorFlags = CType(nFlags Xor TTreeItemFlags.tiVisible, MIDETRA.DTM.PrivateFunctions.TSeparatorFlags)
        oArg.SeparatorFlags = nFlags
        ' With the flags set back, Detach reports ftNothing and the separator stays visible.
        Assert.Equal(IFunctionNotify.ftEvent.ftNothing, oArg.Detach("client"))
        Assert.True(oSeparator.IsVisible)
    End Sub

End Class
