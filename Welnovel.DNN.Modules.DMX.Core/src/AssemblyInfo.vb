#Region " Namespaces "

Imports System.Reflection
Imports System.Runtime.InteropServices

#End Region

' General Information about an assembly is controlled through the following
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

<Assembly: AssemblyCompany("")> 
<Assembly: AssemblyProduct("Welnovel.DNN.Modules.DMX.Core")> 
<Assembly: AssemblyCopyright("")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: AssemblyTitle("Welnovel.DNN.Modules.DMX.Core")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCulture("")> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' The Major and Minor version numbers are used mainly for identifying which base
' a module is build against.
<Assembly: AssemblyVersion("6.6.1.0")> 

' The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("48aecef8-dc51-42f9-931c-9f2ea9a4daf0")> 
