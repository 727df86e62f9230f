Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Resources

<Assembly: AssemblyTitle("ZenvitoCommon")>
<Assembly: AssemblyDescription("")>
<Assembly: AssemblyCompany("Example Vendor")>
<Assembly: AssemblyProduct("ZenvitoCommon")>
<Assembly: AssemblyCopyright("Copyright © elmeMex 2017 - 2019")>
<Assembly: AssemblyTrademark("")>
<Assembly: ComVisible(False)>
<Assembly: Guid("4cc9a5d3-47dd-44d0-9bab-a04ea59a4dd8")>
<Assembly: AssemblyVersion("14.1.105.822")>
<Assembly: NeutralResourcesLanguageAttribute("en-AU")>
<Assembly: AssemblyFileVersion("14.1.105.822")>
