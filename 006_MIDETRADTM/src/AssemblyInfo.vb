Imports System.Reflection

' 002's CDtmDefaultProtocolFactory loads this plug-in as "MidetraDtmFdtComm_HART,
' Version=0.9.3598.1111" for the HART bus category.
<Assembly: AssemblyTitle("MidetraDtmFdtComm_HART")>
<Assembly: AssemblyDescription("HART communication plug-in of the MIDETRA DTM")>
<Assembly: AssemblyCompany("MIDETRA")>
<Assembly: AssemblyProduct("MIDETRA DTM")>
<Assembly: AssemblyVersion("0.9.3598.1111")>
<Assembly: AssemblyFileVersion("0.9.3598.1111")>
