Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

<Assembly: AssemblyTitle("Motorola MC3190 library")> 
<Assembly: AssemblyDescription("RFID library for MC3190 Windows mobile devices")> 
<Assembly: AssemblyCompany("Northern+Apex CF")> 

' General Version information.
<Assembly: AssemblyVersion("1.1.3")> 
<Assembly: AssemblyFileVersion("1.1.3")> 

' The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("ab5d51a8-f0c3-4b8b-9257-efa7c53b1eda")> 

<Assembly: AssemblyCopyright("Copyright © 2024, Northern+Apex CF")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: AssemblyCulture("")> 
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Epc.Tests")>
