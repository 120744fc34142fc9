/*
 * Exercises the signature library through three xUnit facts. The first reads licence XML into
 * modules and queries rights, expiry and limits. The second signs a file list with an RSA key and
 * checks that verification fails for a wrong key, a changed file or an edited list. The third
 * covers the trial-day registry codes. Each fact builds its own inputs: a nested licence reader
 * subclass, fresh RSA key pairs, temporary folders and a uniquely named registry company.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using LANTAVIA.Libraries.Signature;
using Microsoft.Win32;
using Xunit;

public class SignatureTests {
  // The test's own licence data for this library's reader; no licence satellite is made.
  const string LicenceXml =
    "<license><product>TestDevice</product><licensor url='http://licensor.test'>Test Licensor</licensor>" +
    "<licensee url='http://licensee.test'><name>Test Licensee</name><company>Test Company</company></licensee>" +
    "<module name='General'><type>DeviceType</type><right>Standard</right>" +
    "<date licensing='01.02.2020' expire='Never'/><limits parameters='100' functions='Unlimited'/></module>" +
    "<module name='Signature'><right>Files</right><date licensing='01.02.2020' expire='31.12.2020'/></module>" +
    "</license>";

  /// <summary>
  /// Supplies the reader with the ordered rights list and the limit attribute names it reads. The
  /// tests expect rank comparisons to follow the array order, so Standard counts as at least Trial
  /// but not as Professional.
  /// </summary>
  class Licence : CXmlLicenseSatelite {
    static readonly string[] Rights = { "Unlicensed", "Trial", "Standard", "Professional", "Site" };
    protected override string[] GetRights { get { return Rights; } }
    protected override string[] GetLimits { get { return new[] { "parameters", "functions" }; } }
  }

  [Fact]
  public void LicenceXmlIsReadIntoModulesWithRightExpiryAndLimits() {
    var licence = new Licence();
    // Read reports malformed XML by returning false, as the last assertion of this fact shows.
    Assert.True(licence.Read(LicenceXml));
    Assert.Equal(new[] { "TestDevice", "Test Licensor", "Test Licensee", "Test Company", "http://licensor.test" },
      new[] { licence.Product, licence.Licensor, licence.Name, licence.Company, licence.LicensorUrl });

    CLicenseModule general = licence.GetModule("General");
    // The licensing attribute is read day first, as the expected DateTime shows.
    Assert.Equal(new DateTime(2020, 2, 1), general.Date);
    Assert.True(general.IsGranted("Standard"));
    Assert.False(general.IsGranted("Trial"));
    // Standard sits at index 2 of Rights, so Trial at 1 and Standard pass, while Professional at 3
    // fails.
    Assert.True(general.IsAtLeastGranted("Trial"));
    Assert.True(general.IsAtLeastGranted("Standard"));
    Assert.False(general.IsAtLeastGranted("Professional"));
    Assert.False(general.IsAtLeastGranted("Gold"));                 // a right the rights do not know
    Assert.False(general.IsExpired);                                // "Never"
    // Limits are inclusive: with parameters set to 100, a count of 100 is allowed and 101 exceeds
    // it.
    Assert.False(general.IsExceeded("parameters", 100));
    Assert.True(general.IsExceeded("parameters", 101));
    Assert.False(general.IsExceeded("functions", int.MaxValue));    // "Unlimited"
    // A limit name absent from the module counts as exceeded for any count, even zero.
    Assert.True(general.IsExceeded("variants", 0));                 // no such limit

    CLicenseModule signature = licence.GetModule("Signature");
    Assert.Equal("Files", signature.Right);
    // The right is taken as written although Files is not in Rights, and an expiry already past
    // makes the module report expired.
    Assert.True(signature.IsExpired);
    Assert.Equal(new DateTime(2020, 12, 31), signature.Expire);

    Assert.False(new Licence().Read("<license><module name='General'>"));  // broken XML
  }

  [Fact]
  public void SignedFileListIsVerifiedAndATamperedFileRejected() {
    // A fresh temp folder per run keeps other runs' files out of the signed list.
    string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    Directory.CreateDirectory(dir);
    File.WriteAllText(Path.Combine(dir, "a.xml"), "<a>1</a>");
    File.WriteAllBytes(Path.Combine(dir, "b.bin"), new byte[] { 1, 2, 3 });
    string privateKey, publicKey, otherKey;
    // ToXmlString(true) includes the private parameters needed to sign; false exports only the
    // public part used to verify.
    using (var rsa = new RSACryptoServiceProvider(1024)) { privateKey = rsa.ToXmlString(true); publicKey = rsa.ToXmlString(false); }
    using (var rsa = new RSACryptoServiceProvider(1024)) otherKey = rsa.ToXmlString(false);

    var provider = new CXmlSignedFileProvider();
    Assert.True(provider.Sign(dir, "SignedFiles.xml", new[] { "a.xml", "b.bin" }, privateKey, false));
    Assert.True(provider.Verify(dir, "SignedFiles.xml", publicKey, false));
    // A public key from an unrelated pair must not verify the same list.
    Assert.False(provider.Verify(dir, "SignedFiles.xml", otherKey, false));

    File.WriteAllBytes(Path.Combine(dir, "b.bin"), new byte[] { 1, 2, 4 });
    Assert.False(provider.Verify(dir, "SignedFiles.xml", publicKey, false));

    // Restoring the original bytes shows that verification depends on file contents, and leaves
    // the edited list as the only change for the next check.
    File.WriteAllBytes(Path.Combine(dir, "b.bin"), new byte[] { 1, 2, 3 });
    Assert.True(provider.Verify(dir, "SignedFiles.xml", publicKey, false));
    string list = File.ReadAllText(Path.Combine(dir, "SignedFiles.xml"));
    File.WriteAllText(Path.Combine(dir, "SignedFiles.xml"), list.Replace("\"b.bin\"", "\"a.xml\""));
    Assert.False(provider.Verify(dir, "SignedFiles.xml", publicKey, false));   // the list itself is signed

    // a target folder given relative to the current one
    string relative = Guid.NewGuid().ToString("N");
    // A relative folder checks that paths resolve against the current directory; the finally block
    // removes it even when an assertion fails.
    Directory.CreateDirectory(relative);
    try {
      File.WriteAllText(Path.Combine(relative, "a.xml"), "<a>1</a>");
      Assert.True(provider.Sign(relative, "SignedFiles.xml", new[] { "a.xml" }, privateKey, false));
      Assert.True(provider.Verify(relative, "SignedFiles.xml", publicKey, false));
    } finally { Directory.Delete(relative, true); }
  }

  [Fact]
  public void TrialDaysTellMissingValidAndTamperedRegistrations() {
    // Mono keeps its registry in files under this folder (read at the first registry use).
    string store = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", store);
    // A random suffix keeps each run's registry key unique.
    string company = "TestCompany" + Guid.NewGuid().ToString("N").Substring(0, 8);

    // The code is -2 when the product was never registered, and 0 on the day of registration.
    Assert.Equal(-2, CTrialDays.GetElapsedTrialDays(company, "Missing"));
    Assert.Equal(TrialLicenseErrors.Unregistered, CTrialDays.ElapsedTrialDaysToTrialLicenseErrors(-2));

    CTrialDays.Register(company, "Valid");
    Assert.Equal(0, CTrialDays.GetElapsedTrialDays(company, "Valid"));
    // With 0 days elapsed, 30 remain, and 31 elapsed days map to Expired.
    Assert.Equal(30, CTrialDays.RemainingTrialDays(0));
    Assert.Equal(TrialLicenseErrors.None, CTrialDays.ElapsedTrialDaysToTrialLicenseErrors(0));
    Assert.Equal(TrialLicenseErrors.Expired, CTrialDays.ElapsedTrialDaysToTrialLicenseErrors(31));

    CTrialDays.Register(company, "Tampered");
    // Only RegisteredDate is overwritten, moved 400 days back, while the other values written by
    // Register stay; this yields -4, mapped to InvalidDate.
    using (RegistryKey key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + company + "\\Tampered", true))
      key.SetValue("RegisteredDate", DateTime.Today.AddDays(-400).ToString("dd.MM.yyyy"));
    Assert.Equal(-4, CTrialDays.GetElapsedTrialDays(company, "Tampered"));
    Assert.Equal(TrialLicenseErrors.InvalidDate, CTrialDays.ElapsedTrialDaysToTrialLicenseErrors(-4));

    // Once RegisteredDateKey is removed the code becomes -3, distinct from the -4 for the altered
    // date alone.
    using (RegistryKey key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + company + "\\Tampered", true))
      key.DeleteValue("RegisteredDateKey");
    Assert.Equal(-3, CTrialDays.GetElapsedTrialDays(company, "Tampered"));
  }
}
