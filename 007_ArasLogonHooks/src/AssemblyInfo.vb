Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

<Assembly: AssemblyTitle("Aras.LogonHooks.WindowsAuth")> 
<Assembly: AssemblyDescription("Aras Innovator LogonHooks for Windows Authentication")> 
<Assembly: AssemblyConfiguration("")> 
<Assembly: AssemblyCompany("Aras Corporation")> 
<Assembly: AssemblyProduct("Aras Innovator")> 
<Assembly: AssemblyCopyright("© Aras Corporation. Copyright 2006, 2007, 2008, 2009. All rights reserved.")> 
<Assembly: AssemblyTrademark("")> 
<Assembly: AssemblyCulture("")> 

<Assembly: ComVisible(False)> 
