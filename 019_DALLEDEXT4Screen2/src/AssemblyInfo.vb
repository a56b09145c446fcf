Imports System.Reflection
Imports System.Resources
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("T4Screen")>
<Assembly: AssemblyDescription("")>
<Assembly: AssemblyCompany("Northwind Traders")>
<Assembly: AssemblyProduct("T4Screen")>
<Assembly: AssemblyCopyright("Copyright (c) Northwind Traders 2018")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("1c759379-776c-41f5-9043-e0b584eeab9a")>

'Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision

<Assembly: AssemblyVersion("4.7.0.0")>

<Assembly: CLSCompliant(False)>
<Assembly: NeutralResourcesLanguage("en-US")>
