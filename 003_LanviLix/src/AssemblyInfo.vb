Imports System.Reflection
Imports System.Runtime.InteropServices

' General information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes
<Assembly: AssemblyTitle("LanviLix and Security DLL")>
<Assembly: AssemblyDescription("COM DLL started in .NET 2014, zum Ersatz der VB6")>
<Assembly: AssemblyConfiguration("")>
<Assembly: AssemblyCompany("Ixletec International AG")>
<Assembly: AssemblyProduct("IxletecDLL 4.0")>
<Assembly: AssemblyCopyright("Copyright © 2014")>
<Assembly: AssemblyTrademark("")>

<Assembly: ComVisible(False)>

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("61139b5c-1108-4ab8-8263-149b7f50eadd")>

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Revision and Build Numbers 
' by using the '*' as shown below:
' <Assembly: AssemblyVersion("1.0.*")> 

<Assembly: AssemblyVersion("2016.0.0.1")>
<Assembly: AssemblyFileVersion("2016.0.0.1")>
