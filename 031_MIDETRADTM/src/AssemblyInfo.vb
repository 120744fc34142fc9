Imports System.Reflection

' 002's CDtmDefaultProtocolFactory loads this plug-in as "MidetraDtmFdtComm_PB,
' Version=0.9.3598.1111" for the Profibus DP bus categories.
<Assembly: AssemblyTitle("MidetraDtmFdtComm_PB")>
<Assembly: AssemblyDescription("Profibus communication plug-in of the MIDETRA DTM")>
<Assembly: AssemblyCompany("MIDETRA")>
<Assembly: AssemblyProduct("MIDETRA DTM")>
<Assembly: AssemblyVersion("0.9.3598.1111")>
<Assembly: AssemblyFileVersion("0.9.3598.1111")>
