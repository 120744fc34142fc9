/*
 * Checks the rules of the process model library. CProcessValue is tested for comparison across
 * types, checked conversion, unit tables and precision, and CProcessTag for tolerance and range
 * handling. Other tests cover CProcessRange parsing and merging, tag list selection by conditions,
 * and how depend chains resolve and are notified. The nested test classes form one chain.
 * CTestServer creates CTestModel and CTestMirror, and the model serves one root group "G" holding
 * one block "B" of type "BT". That block has a single double tag "Value" at address "V" with start
 * value 1 and range 0..100. Start must run before the server's Mirror is used.
 */
using System;

using LANTAVIA.Libraries.Core;
using LANTAVIA.Libraries.ProcessModel;
using Xunit;

namespace CSharpTests
{
    /// <summary>
    /// The rules of 013 LANTAVIA.Libraries.ProcessModel: values, ranges, tag lists, depends and history.
    /// </summary>
    public class ProcessModelTests
    {
        /// <summary>
        /// Global data for tags: a fixed value tolerance set in the constructor and an empty range
        /// tolerance, so only value changes within the tolerance are ignored.
        /// </summary>
        private class CGlobalData : IProcessMirrorGlobalData
        {
            private readonly CValueInterval m_Tolerance;
            public CGlobalData(double tolerance) { m_Tolerance = new CValueInterval(tolerance); }
            public CValueInterval ValueTolerance { get { return m_Tolerance; } }
            public CValueInterval RangeTolerance { get { return CValueInterval.Empty; } }
        }

        #region values
        [Fact]
        public void ValuesCompareAcrossTypesAndConvertOnlyWhatFits()
        {
            // An Int32 5 equals a double 5.0, and Empty sorts below any number, even -1.
            Assert.True(new CProcessValue(5) == new CProcessValue(5.0));
            Assert.True(new CProcessValue(3) < new CProcessValue(3.5));
            Assert.True(new CProcessValue("b") > new CProcessValue("a"));
            Assert.True(CProcessValue.Empty < new CProcessValue(-1));

            // An Int32 value refuses text that is not a number and 1e12, which is above
            // Int32.MaxValue (2147483647), and keeps 7; "42" is accepted and the type stays Int32.
            CProcessValue number = new CProcessValue(7, TypeCode.Int32);
            Assert.Equal(CVariantValue.eConvertValue.cvMismatching, number.SetConvertValue("abc"));
            Assert.Equal(CVariantValue.eConvertValue.cvMismatching, number.SetConvertValue(1e12));
            Assert.Equal("7", number.ToString());
            Assert.Equal(CVariantValue.eConvertValue.Ok, number.SetConvertValue("42"));
            Assert.Equal(TypeCode.Int32, number.DataType);
            Assert.True(number == new CProcessValue(42.0));
        }

        [Fact]
        public void ValuesConvertBetweenUnitsOfTheirTable()
        {
            // Each unit is added with a factor and an offset; with these numbers 100 degC becomes
            // 100 * 1.8 + 32 = 212 degF.
            CProcessUnitTable temperature = new CProcessUnitTable();
            temperature.Add("degC", 1, 0);
            temperature.Add("degF", 1.8, 32);

            CProcessValue value = new CProcessValue(100.0, TypeCode.Double);
            value.SetUnitTable(temperature, "degC");
            CProcessValue fahrenheit = null;
            Assert.True(value.GetUnitValue("degF", ref fahrenheit));
            Assert.True(fahrenheit == new CProcessValue(212.0));
            // "K" is not in the table, so the lookup fails and returns false.
            Assert.False(value.GetUnitValue("K", ref fahrenheit));

            // Changing the reference unit also converts the stored value, so 100 degC becomes 212
            // in degF.
            value.ChangeRefUnit("degF");
            Assert.Equal("degF", value.RefUnit);
            Assert.True(value == new CProcessValue(212.0));
        }

        [Fact]
        public void PrecisionAndToleranceDecideWhatCountsAsAChange()
        {
            CProcessValue pi = new CProcessValue(3.14159, TypeCode.Double);
            // On a double, Precision gives decimal places (3.14159 becomes "3.14"); on a string it
            // gives the number of characters kept ("abcdef" becomes "abc").
            pi.Precision = 2;
            Assert.Equal("3.14", pi.ToPrecisionString());

            CProcessValue text = new CProcessValue("abcdef", TypeCode.String);
            text.Precision = 3;
            Assert.Equal("abc", text.ToPrecisionString());

            // With tolerance 0.5, the first value 10.0 is taken, 10.3 differs by 0.3 and is
            // refused, leaving 10.0, and 11.0 differs by 1.0 and is taken.
            CProcessTag tag = new CProcessTag("Level", TypeCode.Double, new CGlobalData(0.5));
            Assert.True(tag.SetValue(new CProcessValue(10.0), true));
            Assert.False(tag.SetValue(new CProcessValue(10.3), true));
            Assert.True(tag.Value == new CProcessValue(10.0));
            Assert.True(tag.SetValue(new CProcessValue(11.0), true));
        }

        [Fact]
        public void ValueOutOfRangeIsCapturedRefusedOrMarked()
        {
            CProcessTag tag = new CProcessTag("Level", TypeCode.Double, new CGlobalData(0));
            tag.Range = CProcessRange.Parse("0..100", TypeCode.Double);

            // Without a condition, 150 outside 0..100 is refused with svUnchanged and the tag
            // stays empty.
            Assert.Equal(CProcessTag.eSetCondition.svUnchanged, tag.SetValueInRange(new CProcessValue(150.0)));
            Assert.True(tag.Value.IsEmpty);

            // Asking for svViolate lets the out-of-range value through, and the tag state is
            // marked out of range.
            Assert.Equal(CProcessTag.eSetCondition.svViolate,
                tag.SetValueInRange(new CProcessValue(150.0), CProcessTag.eSetCondition.svViolate));
            Assert.True(tag.State.IsOutOfRange);

            // With svInRange, -5 is moved to the nearest bound 0, the result still reports
            // svViolate, and the out-of-range mark is cleared.
            Assert.Equal(CProcessTag.eSetCondition.svViolate,
                tag.SetValueInRange(new CProcessValue(-5.0), CProcessTag.eSetCondition.svInRange));
            Assert.True(tag.Value == new CProcessValue(0.0));
            Assert.False(tag.State.IsOutOfRange);
        }
        #endregion

        [Fact]
        public void RangeIsParsedAndTested()
        {
            // Bounds are inclusive (30 is inside) and 15 falls in the gap. For 18 the nearest
            // value is 20, at distance 2, rather than 10, at distance 8.
            CProcessRange range = CProcessRange.Parse("0..10,20..30", TypeCode.Int32);
            Assert.Equal(2, range.Count);
            Assert.True(range.IsBetween(new CProcessValue(5)));
            Assert.False(range.IsBetween(new CProcessValue(15)));
            Assert.True(range.IsBetween(new CProcessValue(30)));
            Assert.True(range.GetNearest(new CProcessValue(18)) == new CProcessValue(20));
            Assert.Equal("0..10,20..30", range.ToString());

            // A bound that does not parse gives an empty range from TryParse.
            Assert.True(CProcessRange.TryParse("1..x", TypeCode.Int32).IsEmpty);
            // ".." with no bounds yields the total range of the type.
            Assert.True(CProcessRange.Parse("..", TypeCode.Byte).IsTotal);

            // a list of single characters, with a space after each comma
            CProcessRange letters = CProcessRange.Parse("a, b", TypeCode.String);
            Assert.Equal(2, letters.Count);
            Assert.True(letters.IsBetween(new CProcessValue("b", TypeCode.String)));

            // overlapping ranges merge into one, and the count of the merged ones is returned
            CProcessRange overlapping = CProcessRange.Parse("0..10,5..20", TypeCode.Int32);
            // 0..10 and 5..20 overlap, merge into 0..20, and Optimize returns 1.
            Assert.Equal(1, overlapping.Optimize());
            Assert.Equal("0..20", overlapping.ToString());
            // 0..5 shares the minimum of 0..10 and lies inside it, so the merged range is 0..10.
            CProcessRange sameMinimum = CProcessRange.Parse("0..10,0..5", TypeCode.Int32);
            Assert.Equal(1, sameMinimum.Optimize());
            Assert.Equal("0..10", sameMinimum.ToString());
        }

        [Fact]
        public void TagListIsSelectedByNamesAndPatterns()
        {
            CProcessTagList tags = new CProcessTagList();
            foreach (string name in new string[] { "Temp1", "Temp2", "Pressure" })
                tags.Add(new CProcessTag(name, TypeCode.Double));

            // Names with no matching tag, such as "Flow", are ignored, leaving only "Pressure".
            CProcessTagList byName = tags.Select(new CProcessSelectFromNamesCondition(new string[] { "Pressure", "Flow" }));
            Assert.Equal(1, byName.Count);
            Assert.Equal("Pressure", byName[0].Name);

            CProcessTagList byPattern = tags.Select(new CProcessSelectRegExCondition("^Temp"));
            Assert.Equal(2, byPattern.Count);

            // The And keeps tags matching "^Temp", and the Not removes the one matched by the
            // class pattern built from "2", which leaves Temp1.
            IProcessObjectSelectCondition notTemp2 = new CProcessObjectAndCondition(
                new CProcessSelectRegExCondition("^Temp"),
                new CProcessObjectNotCondition(new CProcessSelectRegExCondition(CRegExPattern.FormatClass("2"))));
            CProcessTagList selected = tags.Select(notTemp2);
            Assert.Equal(1, selected.Count);
            Assert.Equal("Temp1", selected[0].Name);

            // An empty pattern matches all three tags. Find returns the zero-based index, and
            // "Pressure" was added third.
            Assert.Equal(3, tags.Select(new CProcessSelectRegExCondition(string.Empty)).Count);
            Assert.Equal(2, tags.Find("Pressure"));
        }

        [Fact]
        public void DependOnTagFollowsItsValueAndIsResolvedAgainAfterAChange()
        {
            CProcessTag source = new CProcessTag("Source", TypeCode.Double, new CGlobalData(0));
            source.SetValue(new CProcessValue(1.0), true);
            // The value depend registers itself on the source tag under its name, which is how
            // GetControlDepend finds it again.
            CProcessValueDepend valueDepend = new CProcessValueDepend(source);
            CProcessPropDepend property = new CProcessPropDepend("Limit", valueDepend);

            Assert.True(property.Value == new CProcessValue(1.0));
            Assert.True(property.IsResolved);
            Assert.Same(valueDepend, source.GetControlDepend(valueDepend.Name));

            // NotifyChange marks the dependent property unresolved. Reading Value then resolves it
            // again and yields the new 2.0.
            source.SetValue(new CProcessValue(2.0), true);
            valueDepend.NotifyChange(source);
            Assert.False(property.IsResolved);
            Assert.True(property.Value == new CProcessValue(2.0));
            Assert.True(property.IsResolved);
        }

        /// <summary>
        /// GetDepend returns whatever Link holds, which lets the test close a chain back onto this
        /// object.
        /// </summary>
        private class CLinkDepend : CProcessDepend
        {
            public CProcessDepend Link;
            protected override CProcessDepend GetDepend(CProcessDepend precDepend) { return Link; }
        }

        [Fact]
        public void InvalidAndCyclicDependsStayInvalidAndClonesAreNotified()
        {
            Assert.True(CInvalidDepend.Exemplar.Value.IsEmpty);
            Assert.False(CInvalidDepend.Exemplar.IsValid);

            // link points to "Back", which points back to link; the cycle gives an empty value and
            // an invalid depend.
            CLinkDepend link = new CLinkDepend();
            link.Link = new CProcessPropDepend("Back", link);
            Assert.True(link.Value.IsEmpty);
            Assert.False(link.IsValid);

            // Q depends on P, and P on the constant 3.
            CProcessPropDepend p = new CProcessPropDepend("P", new CConstDepend(3));
            CProcessPropDepend q = new CProcessPropDepend("Q", p);
            ICloneProvider provider = new CCloneProvider();
            // q is cloned before p with the same provider. Notifying the clone of p still
            // unresolves the clone of q, so the clones end up linked to each other.
            CProcessDepend qClone = (CProcessDepend)provider.SelfCloneOf(q);
            CProcessDepend pClone = (CProcessDepend)provider.SelfCloneOf(p);
            Assert.True(qClone.Value == new CProcessValue(3));
            Assert.True(qClone.IsResolved);
            pClone.NotifyChange(null);
            Assert.False(qClone.IsResolved);
        }

        #region history through a mirror
        /// <summary>
        /// Tag description: "Value", read-write, Double, 2 decimals, address "V", start value "1",
        /// process scope.
        /// </summary>
        private class CTestTagDesc : CProcessTagDesc
        {
            public override string TagName { get { return "Value"; } }
            public override string TagModeStr { get { return "rw"; } }
            public override string TagDataTypeStr { get { return "Double"; } }
            public override double Precision { get { return 2; } }
            public override string TagAddress { get { return "V"; } }
            public override string StartValue { get { return "1"; } }
            public override CProcessTag.eScope Scope { get { return CProcessTag.eScope.tsProcess; } }
        }

        /// <summary>
        /// Tag data matches only address "V" and supplies text, unit "m", start value "1" and range
        /// 0..100.
        /// </summary>
        private class CTestTagData : CProcessTagData
        {
            public override bool Select(string tagAddress, string blockRef) { return tagAddress == "V"; }
            public override string Text { get { return "value"; } }
            public override string Unit { get { return "m"; } }
            public override string StartValue { get { return "1"; } }
            public override string Range { get { return "0..100"; } }
        }

        /// <summary>
        /// Block description opens only type "BT" and has one tag "Value", no aspects and no
        /// events.
        /// </summary>
        private class CTestBlockDesc : CProcessBlockDesc
        {
            public override bool Open(string blockType) { return blockType == "BT"; }
            public override int TagCount { get { return 1; } }
            public override string GetTagName(int index) { return "Value"; }
            public override CProcessTagDesc GetTagDesc(int index) { return new CTestTagDesc(); }
            public override CProcessTagDesc GetTagDesc(string name) { return new CTestTagDesc(); }
            public override int AspectCount { get { return 0; } }
            public override string GetAspectName(int index) { return string.Empty; }
            public override CProcessAspectDesc GetAspectDesc(int index) { return null; }
            public override int EventCount { get { return 0; } }
            public override string GetEventName(int index) { return string.Empty; }
            public override CProcessAspectDesc GetEventDesc(int index) { return null; }
        }

        /// <summary>
        /// Block data matches only the block named "B".
        /// </summary>
        private class CTestBlockData : CProcessBlockData
        {
            public override bool Select(CProcessKey blockKey) { return blockKey.Name == "B"; }
            public override string Text { get { return "block"; } }
            public override CProcessTagData CreateTagData() { return new CTestTagData(); }
        }

        /// <summary>
        /// Group table with the single group id "G".
        /// </summary>
        private class CTestGroupTable : CProcessGroupTable
        {
            public CTestGroupTable() : base("groups") { }
            public override bool Open() { return true; }
            public override int GroupCount { get { return 1; } }
            public override string GetGroupId(int index) { return "G"; }
            public override string GetGroupName(int index) { return "Group"; }
            public override string GetGroupType(int index) { return "T"; }
        }

        /// <summary>
        /// Root group "G" with no subgroups and one block named "B" of type "BT", whose id is
        /// empty.
        /// </summary>
        private class CTestGroupDesc : CProcessGroupDesc
        {
            public override bool Open(string groupId) { return groupId == "G"; }
            public override string GroupType { get { return "T"; } }
            public override bool IsRoot { get { return true; } }
            public override string GroupID { get { return "G"; } }
            public override string GroupName { get { return "Group"; } }
            public override int GroupCount { get { return 0; } }
            public override string GetGroupID(int index) { return string.Empty; }
            public override string GetGroupName(int index) { return string.Empty; }
            public override int BlockCount { get { return 1; } }
            public override string GetBlockId(int index) { return string.Empty; }
            public override string GetBlockName(int index) { return "B"; }
            public override string GetBlockType(int index) { return "BT"; }
        }

        /// <summary>
        /// Simulated model that is always open, with all rates set to 1 and no alarm sequence. It
        /// wires the default block definition and table to the test group, block and tag
        /// descriptions.
        /// </summary>
        private class CTestModel : CProcessModelBase
        {
            public override bool Open() { return true; }
            public override bool IsOpen { get { return true; } }
            public override bool IsSimulated { get { return true; } }
            public override string DataSource { get { return "test"; } }
            public override double ASRRate { get { return 1; } }
            public override short MirrorRate { get { return 1; } }
            public override short AlarmRate { get { return 1; } }
            public override bool UseAlarmSequence { get { return false; } }
            public override CProcessBlockDef GetBlockDefinition() { return new CDefaultBlockDef(); }
            public override CProcessGroupTable GetGroupTable() { return new CTestGroupTable(); }
            public override CProcessGroupDesc CreateGroupDesc() { return new CTestGroupDesc(); }
            public override CProcessBlockTable CreateBlockTable() { return new CDefaultBlockTable(); }
            public override CProcessBlockDesc CreateBlockDesc() { return new CTestBlockDesc(); }
            public override CProcessBlockData CreateBlockData() { return new CTestBlockData(); }
        }

        /// <summary>
        /// Blocks create plain tags, and SelfClone returns the same block rather than a copy.
        /// </summary>
        private class CTestBlock : CProcessBlock
        {
            protected override CProcessTag CreateTag(string tagName, TypeCode type) { return new CProcessTag(tagName, type); }
            public override ICloneSource SelfClone(ICloneProvider provider) { return this; }
        }

        private class CTestGroup : CProcessGroup
        {
            public override ICloneSource SelfClone(ICloneProvider provider) { return this; }
        }

        /// <summary>
        /// Clone builds a fresh mirror on the given trans provider, and the clone provider is not
        /// used.
        /// </summary>
        private class CTestMirror : CProcessMirror
        {
            public CTestMirror(IProcessTransProvider provider) : base(provider) { }
            protected override CProcessBlock CreateBlock() { return new CTestBlock(); }
            protected override CProcessGroup CreateGroup() { return new CTestGroup(); }
            public override CProcessMirror Clone(IProcessTransProvider transProvider, ICloneProvider cloneProvider)
            {
                return new CTestMirror(transProvider);
            }
        }

        /// <summary>
        /// Start runs InitASR. While LeaveReadsUnprocessed is set, read orders are reported as
        /// submitted and never passed to the base server.
        /// </summary>
        private class CTestServer : CVirtualTransServer
        {
            public bool Start() { return InitASR(); }
            protected override CProcessModelBase CreateModelBase() { return new CTestModel(); }
            protected override CProcessMirror CreateMirror() { return new CTestMirror(this); }
            protected override CProcessTransServer CloneSubServer() { return null; }
            public override int ConnectState { get { return 0; } }

            public bool LeaveReadsUnprocessed;
            protected override CProcessOrder.eState ReadProcessOrder(CProcessOrder order, CProcessOrder.ProcessCallbackDelegate pCallback)
            {
                return LeaveReadsUnprocessed ? CProcessOrder.eState.osSubmitted : base.ReadProcessOrder(order, pCallback);
            }
        }

        [Fact]
        public void HistoryRestoresTheValueAClientChanged()
        {
            CTestServer server = new CTestServer();
            Assert.True(server.Start());
            CProcessMirror mirror = server.Mirror;
            // The key names group "G" and block "B", with an empty third part.
            CProcessKey block = new CProcessKey("G", "B", string.Empty);
            // The tag starts at the description's start value 1.
            Assert.True(mirror.GetValueWait(block, "Value") == new CProcessValue(1.0));
            Assert.False(mirror.ParamHistory.IsSaveable(CProcessHistoryTagProperty.eProperty.phRange));
            // A tag name the block does not hold reports tcUnknown.
            Assert.Equal(CProcessTag.eClass.tcUnknown, mirror.GetTagClass(block, "Missing"));

            CProcessHistoryClient client = new CProcessHistoryClient("client");
            // The same client sets two values in a row. Restoring returns 1 and brings back 1.0,
            // the value before the client's first change, not 42.
            Assert.True(mirror.SetValueWait(block, "Value", new CProcessValue(42.0), client));
            Assert.True(mirror.SetValueWait(block, "Value", new CProcessValue(43.0), client));
            Assert.True(mirror.GetValueWait(block, "Value") == new CProcessValue(43.0));

            Assert.Equal(1, mirror.RestoreFromHistory(client));
            Assert.True(mirror.GetValueWait(block, "Value") == new CProcessValue(1.0));
            // A client that changed nothing restores nothing.
            Assert.Equal(0, mirror.RestoreFromHistory(new CProcessHistoryClient("other")));

            // This server starts no sub server (Guid.Empty) and gives no alarm sequence.
            Assert.Equal(Guid.Empty, server.StartSubServer(null));
            Assert.Null(server.GetAlarmSequence(true));
        }

        [Fact]
        public void SyncReadThatIsNotProcessedReportsAFailure()
        {
            CTestServer server = new CTestServer();
            Assert.True(server.Start());
            CProcessMirror mirror = server.Mirror;
            // One operation tag for "Value" of block "B" is turned into a tag list for the sync
            // read.
            CProcessTagList tags = mirror.GetTagListFromOperationTags(new IProcessOperationTag[] {
                new CProcessOperationTag(new CProcessKey("G", "B", string.Empty), "Value") });
            // A processed read returns 0.
            Assert.Equal(0, mirror.SyncReadTagList(tags, null, null));

            server.LeaveReadsUnprocessed = true;
            // When the order stays submitted, the sync read reports -1.
            Assert.Equal(-1, mirror.SyncReadTagList(tags, null, null));
        }
        #endregion
    }
}
