/*
 * Tests helpers of the core library. They cover cloning a cyclic graph through a clone provider,
 * reading and rewriting assembly names, converting and comparing variant values, and saving and
 * restoring states in a history. They also cover smaller helpers: sorting arrays, delimited lists,
 * rate scaling, tolerances, and building objects by reflection or from source compiled at run
 * time. Small nested types implement the library's interfaces so that its calls into them can be
 * counted or observed, and the tests share no state.
 */
using System;
using System.Collections;
using System.IO;
using LANTAVIA.Libraries.Core;
using Xunit;

public class LibrariesCoreTests {
  // A graph node cloned the way the process model clones its depend tables: the clone
  // registers itself in progress with a re-entry point and fills its children from there.
  class Node : ICloneSource {
    /// <summary>
    /// Holds the index of the next child to clone, so a Resume started again from this point skips
    /// the children already done.
    /// </summary>
    class ReEntryPoint : ICloneReEntryPoint { public int Index; }
    public readonly string Name;
    public Node[] Children = new Node[0];
    /// <summary>
    /// Counts SelfClone calls on this original; the cyclic test expects one per node, showing the
    /// provider does not clone a node twice.
    /// </summary>
    public int SelfClones;
    public Node(string name) { Name = name; }

    /// <summary>
    /// The clone is registered in progress before its children are cloned. When a child leads back
    /// to this node (b to a), the provider hands out this unfinished clone instead of calling
    /// SelfClone again. The clone is deregistered once every child is filled.
    /// </summary>
    ICloneSource ICloneSource.SelfClone(ICloneProvider provider) {
      SelfClones++;
      var clone = new Node(Name) { Children = new Node[Children.Length] };
      var reEntry = new ReEntryPoint();
      provider.RegisterInProgress(this, clone, reEntry);
      clone.Resume(reEntry, this, provider);
      provider.DeregisterInProgress(this);
      return clone;
    }
    bool ICloneSource.Resume(ICloneReEntryPoint reEntryPoint, ICloneSource original, ICloneProvider provider) {
      return Resume((ReEntryPoint)reEntryPoint, (Node)original, provider);
    }
    /// <summary>
    /// Index is set to i + 1 before child i is cloned. With children [b, c], cloning b starts with
    /// Index already 1, so a resumption after b carries on with c. Always returns true.
    /// </summary>
    bool Resume(ReEntryPoint reEntry, Node original, ICloneProvider provider) {
      for (int i = reEntry.Index; i < original.Children.Length; i++) {
        reEntry.Index = i + 1;
        // Children go through the provider rather than their own SelfClone, so nodes already
        // cloned or in progress are looked up instead of copied again.
        Children[i] = (Node)CCloneProvider.SelfCloneOf(provider, original.Children[i]);
      }
      return true;
    }
  }

  [Fact]
  public void CyclicGraphIsClonedOnceThroughItsReEntryPoint() {
    // a has children b and c, and b points back to a, forming the cycle a, b, a.
    var a = new Node("a"); var b = new Node("b"); var c = new Node("c");
    a.Children = new[] { b, c };
    b.Children = new[] { a };
    ICloneProvider provider = new CCloneProvider();

    var clone = (Node)CCloneProvider.SelfCloneOf(provider, a);

    Assert.NotSame(a, clone);
    Assert.Equal(new[] { "b", "c" }, Array.ConvertAll(clone.Children, n => n.Name));
    Assert.Same(clone, clone.Children[0].Children[0]);          // the cycle closes on the clone
    Assert.Equal(new[] { 1, 1, 1 }, new[] { a.SelfClones, b.SelfClones, c.SelfClones });
    // IsCloned gives TRUE for a finished original and NULL for a node the provider has never seen.
    Assert.Same(CTriState.TRUE, provider.IsCloned(a));
    Assert.Same(CTriState.NULL, provider.IsCloned(new Node("x")));
    // The provider keeps finished clones: asking again returns the same object, and SelfClone is
    // not called.
    Assert.Same(clone, CCloneProvider.SelfCloneOf(provider, a)); // a second request gets the same clone
    Assert.Equal(1, a.SelfClones);
  }

  [Fact]
  public void AssemblyInformationIsReadFromABuiltAssembly() {
    // Loads the assertion library's file by path; the version and full name in its info must equal
    // those of the loaded assembly's name.
    string path = typeof(Xunit.Assert).Assembly.Location;
    var loader = new CAssemblyLoader();
    Assert.True(loader.LoadFile(path));
    IAssemblyInfo info = loader.AssemblyInfo;
    var name = loader.Assembly.GetName();
    Assert.Equal(name.Version.ToString(), info.Version);
    Assert.Equal(name.FullName, info.FullName);
    Assert.Equal("xunit.assert", loader.Assembly.GetName().Name);
  }

  [Fact]
  public void AssemblyNamesAreParsedAndRebuilt() {
    string name = null, version = null, token = null, culture = null;
    // Culture "neutral" and token "null" both come back as empty strings, while the name and
    // version are copied.
    Assert.True(CAssemblyLoader.ParseAssemblyName("Dtm.Lic, Version=0.9.0.11, Culture=neutral, PublicKeyToken=null", ref name, ref version, ref token, ref culture));
    Assert.Equal(new[] { "Dtm.Lic", "0.9.0.11", "", "" }, new[] { name, version, token, culture });
    // The two "*" arguments leave version and culture as they were, and the token is replaced. The
    // name is rebuilt with Culture before Version and with spaces around each equals sign.
    Assert.Equal("DtmLicense, Culture = neutral, Version = 0.9.0.11, PublicKeyToken = 0123456789abcdef",
      CAssemblyLoader.ReplaceAssemblyName("Dtm, Version=0.9.0.11, Culture=neutral, PublicKeyToken=null", "DtmLicense", "*", "0123456789abcdef", "*"));
    // Dots are dropped from a namespace to get an assembly name, and CombineNamespace adds a dot
    // only when the first part does not already end with one.
    Assert.Equal("ADtm", CAssemblyLoader.NamespaceToAssemblyName("A.Dtm"));
    Assert.Equal("A.B", CAssemblyLoader.CombineNamespace("A", "B"));
    Assert.Equal("A.B", CAssemblyLoader.CombineNamespace("A.", "B"));
  }

  [Fact]
  public void VariantValueConvertsAndCompares() {
    // Numbers compare by amount across Int32 and Double, but not with the same text typed as
    // String; 0.1 formats back as "0.1".
    var number = new CVariantValue("42", TypeCode.Int32);
    int i = 0; double d = 0; string s = null;
    Assert.True(number.GetValue(ref i));
    Assert.Equal(42, i);
    Assert.Equal(CVariantValue.eConvertValue.Ok, number.GetConvertValue(ref d));
    Assert.Equal(42.0, d);
    Assert.True(number == new CVariantValue("42.0", TypeCode.Double));   // numbers compare by amount
    Assert.False(number == new CVariantValue("42", TypeCode.String));
    Assert.True(CVariantValue.True == new CVariantValue("true", TypeCode.Boolean));
    Assert.Equal("0.1", new CVariantValue("0.1", TypeCode.Double).ToString());

    // A Boolean value created without text is empty: GetValue returns false until SetValue stores
    // a value.
    var flag = new CVariantValue(TypeCode.Boolean);
    bool b = true;
    Assert.False(flag.GetValue(ref b));          // an empty value gives nothing
    Assert.True(flag.SetValue(false));
    Assert.True(flag.GetValue(ref b));
    Assert.False(b);

    // a failed conversion: the value stays as it was
    Assert.Equal(CVariantValue.eConvertValue.cvMismatching, number.SetConvertValue("abc"));
    // "abc" is no number (cvMismatching), and 3000000000 exceeds Int32.MaxValue, 2147483647
    // (conv_error); after both calls the value still reads "42".
    Assert.Equal(CVariantValue.eConvertValue.conv_error, number.SetConvertValue("3000000000"));
    Assert.True(number.GetValue(ref s));
    Assert.Equal("42", s);
    // TryParse of text that is not a UInt32 gives an empty value rather than throwing, and
    // converting Empty gives InvalidValue.
    Assert.True(CVariantValue.TryParse("x1", TypeCode.UInt32).IsEmpty);
    Assert.Equal(CVariantValue.eConvertValue.InvalidValue, CVariantValue.Empty.GetConvertValue(ref i));
  }

  [Fact]
  public void VariantValueReadsTypesFromText() {
    // TypeToParse picks the type the text reads as: "-12" is an Int32, "1.5e3" a Double, other
    // text a String, and empty text Empty. StringToType accepts TypeCode names, so "Real" gives
    // Empty.
    Assert.Equal(TypeCode.Int32, CVariantValue.TypeToParse("-12"));
    Assert.Equal(TypeCode.Double, CVariantValue.TypeToParse("1.5e3"));
    Assert.Equal(TypeCode.String, CVariantValue.TypeToParse("a"));
    Assert.Equal(TypeCode.Empty, CVariantValue.TypeToParse(""));
    Assert.Equal(TypeCode.Int64, CVariantValue.StringToType("Int64"));
    Assert.Equal(TypeCode.Empty, CVariantValue.StringToType("Real"));
    // Text "NaN" typed as Double counts as NaN, and a Double created without text counts as
    // undefined.
    Assert.True(CVariantValue.IsNaN(new CVariantValue("NaN", TypeCode.Double)));
    Assert.True(CVariantValue.IsUndefined(new CVariantValue(TypeCode.Double)));
    Assert.False(CVariantValue.IsUndefined(new CVariantValue("1", TypeCode.Double)));
  }

  // the history's originator and state, as the process model's history client and tag state
  class Originator : IHistoryLinkOriginator {
    public readonly string Client;
    public Originator(string client) { Client = client; }
    public IHistoryOriginator Link { get; set; }
    /// <summary>
    /// Originators are equal by client text, and the one with an empty client is the empty
    /// originator.
    /// </summary>
    public bool IsEmpty { get { return Client == string.Empty; } }
    public bool IsEqual(IHistoryOriginator other) { return other is Originator && ((Originator)other).Client == Client; }
    public object Clone() { return new Originator(Client) { Link = Link }; }
  }
  class State : IHistoryState {
    public readonly string Tag; public readonly int Value;
    public State(string tag, int value) { Tag = tag; Value = value; }
    /// <summary>
    /// States are equal by tag alone, so two states of tag t1 with different values match each
    /// other.
    /// </summary>
    public bool IsEqual(IHistoryState other) { return other is State && ((State)other).Tag == Tag; }
  }
  class History : CHistory {
    /// <summary>
    /// Create builds the collections that RestoreMementos and Remove return. The restore condition
    /// selects by the memento's state, and a negative value makes a state unsaveable.
    /// </summary>
    protected override CHistory Create() { return new History(); }
    protected override IHistorySelectCondition CreateRestoreCondition(CHistoryMemento memento) { return new CHistorySelectCondition(memento.State); }
    protected override bool IsSaveable(CHistoryMemento memento) { return ((State)memento.State).Value >= 0; }
  }

  [Fact]
  public void HistoryMementoIsRegisteredAndRestored() {
    var history = new History();
    var gui = new Originator("gui");
    // The first Register returns null; IsRegistered finds a different Originator object with the
    // same client through IsEqual.
    Assert.Null(history.Register(gui));
    Assert.True(history.IsRegistered(new Originator("gui")));

    // A null originator saves for the registered one. After the following calls the history holds
    // four mementos: t1/1, t1/2 and t2/5 for gui, and t1/9 for other; IsSaveable refuses t3/-1.
    Assert.True(history.SaveState(null, new State("t1", 1)));       // saved for the registered originator
    Assert.True(history.SaveState(null, new State("t1", 2)));
    Assert.True(history.SaveState(null, new State("t2", 5)));
    Assert.False(history.SaveState(null, new State("t3", -1)));    // not saveable
    Assert.True(history.SaveState(new Originator("other"), new State("t1", 9)));
    Assert.True(history.Contains(gui));

    // restoring gives the earliest state of each tag of the originator
    CHistory restored = history.RestoreMementos(new CHistorySelectCondition(gui));
    // One state per tag comes back, the earliest: t1 gives 1 (not 2) and t2 gives 5, and all four
    // mementos stay in the history.
    Assert.Equal(2, restored.Count);
    Assert.Equal(new[] { 1, 5 }, new[] { ((State)restored[0].State).Value, ((State)restored[1].State).Value });
    Assert.Equal(4, history.Count);

    // Remove takes out all three gui mementos and leaves other's; RestoreState then returns its
    // value 9 and leaves the history empty.
    CHistory removed = history.Remove(new CHistorySelectCondition(gui));
    Assert.Equal(3, removed.Count);
    Assert.Equal(1, history.Count);
    Assert.False(history.Contains(gui));
    Assert.Equal(9, ((State)history.RestoreState(new Originator("other"))).Value);
    Assert.Equal(0, history.Count);

    // After Deregister no originator answers a null request, so SaveState without an originator
    // fails.
    history.Deregister();
    Assert.Null(history.GetOriginator(null));
    Assert.False(history.SaveState(null, new State("t1", 1)));
  }

  [Fact]
  public void ListsRatesAndTolerancesFollowTheirRules() {
    // Arrays sort element by element, with a shorter prefix first: [1] before [1, 5] before [2].
    var sorted = new SortedList(new CArrayComparer());
    sorted.Add(new[] { 2 }, "b"); sorted.Add(new[] { 1, 5 }, "a2"); sorted.Add(new[] { 1 }, "a1");
    Assert.Equal(new object[] { "a1", "a2", "b" }, new ArrayList(sorted.Values).ToArray());
    Assert.True(CArrayComparer.IsEqual(new byte[] { 1, 2 }, new byte[] { 1, 2 }));
    Assert.NotEqual(0, CArrayComparer.Compare(new byte[] { 1, 2 }, new byte[] { 1, 3 }));

    // The space after the comma is dropped, so item 1 is "coming". Find of a missing item gives
    // -1, and an index past the end gives an empty string.
    var list = new CDelimitList("going, coming");
    Assert.Equal("coming", list.GetAt(1));
    Assert.Equal(-1, list.Find("gone"));
    Assert.Equal(string.Empty, list.GetAt(2));
    var refs = new CDelimitList(',');
    refs.Add("B1"); refs.Add("B2");
    // The implicit conversion to string joins the items with the list's delimiter and no spaces.
    string text = refs;
    Assert.Equal("B1,B2", text);

    // With Rate 3 every third read of Release is true, here the 3rd and the 6th. ToString(10)
    // shows 10 / 3 with two decimals, 3.33. After Rate is set to 0, Release gives false.
    var scaler = new CRateScaler { Rate = 3 };
    Assert.Equal(new[] { false, false, true, false, false, true }, new[] { scaler.Release, scaler.Release, scaler.Release, scaler.Release, scaler.Release, scaler.Release });
    Assert.Equal("3.33", scaler.ToString(10));
    scaler.Rate = 0;
    Assert.False(scaler.Release);

    // This interval accepts 1000 against 1000.00001 but rejects 1000.1; Empty rejects even a
    // difference of 1e-12.
    var epsilon = new CValueInterval(double.MinValue);
    Assert.True(epsilon.IsInInterval(1000.0, 1000.0 + 1e-5));
    Assert.False(epsilon.IsInInterval(1000.0, 1000.1));
    Assert.False(CValueInterval.Empty.IsInInterval(1.0, 1.0 + 1e-12));
  }

  /// <summary>
  /// Two constructors let the test see which one the dynamic constructor chose.
  /// </summary>
  public class Target {
    public readonly string Kind;
    public Target(int size) { Kind = "size " + size; }
    public Target(string text, IComparer comparer) { Kind = "comparer " + (comparer == null ? "null" : "set"); }
  }

  [Fact]
  public void DynamicConstructorChoosesTheFittingConstructor() {
    // An int argument selects the size constructor. A CSystemTypeString naming IComparer stands
    // for a null argument of that type and selects the comparer constructor. CreateArray builds
    // each element with 7, and a double fits no constructor, so Create throws
    // MissingMethodException.
    Assert.Equal("size 4", ((Target)CDynamicConstructor.Create(typeof(Target), new object[] { 4 })).Kind);
    Assert.Equal("comparer null", ((Target)CDynamicConstructor.Create(typeof(Target),
      new object[] { "x", new CSystemTypeString("System.Collections", "IComparer", "mscorlib") })).Kind);
    var array = (Target[])CDynamicConstructor.CreateArray(2, typeof(Target), 7);
    Assert.Equal(new[] { "size 7", "size 7" }, Array.ConvertAll(array, t => t.Kind));
    Assert.Throws<MissingMethodException>(() => CDynamicConstructor.Create(typeof(Target), new object[] { 1.5 }));
  }

  /// <summary>
  /// Collects what the compiler writes, so the failing compile can be shown to report lines.
  /// </summary>
  class Output : ICompilerOutput {
    public readonly ArrayList Lines = new ArrayList();
    public void WriteLine(string line) { Lines.Add(line); }
    public void WriteLines(string[] lines) { Lines.AddRange(lines); }
  }

  [Fact]
  public void DynamicAssemblyCompilesASourceAndConstructsItsClass() {
    // A fresh folder with a unique name holds this test's source file.
    string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    Directory.CreateDirectory(dir);
    string source = Path.Combine(dir, "Method.cs");
    File.WriteAllText(source, "namespace Test { public class Method { public string Text; public Method(string a, System.Collections.IComparer c) { Text = a + (c == null); } } }");
    var output = new Output();
    var assembly = new CDynamicAssembly();
    Assert.True(assembly.Compile(source, output));
    // Text is "x" followed by the result of c == null, so a null for IComparer yields "xTrue".
    object method = assembly.Construct("Test.Method", new object[] { "x", null });   // a null argument fits the interface
    Assert.Equal("xTrue", method.GetType().GetField("Text").GetValue(method));

    // The same file is overwritten with source that does not compile: Compile returns false and
    // writes its errors to the output.
    File.WriteAllText(source, "namespace Test { public class Broken { int } }");
    Assert.False(assembly.Compile(source, output));
    Assert.NotEmpty(output.Lines);
  }
}
