Imports System.Reflection
Imports System.Runtime.InteropServices

' CompanyName names the Task Scheduler folder of the tasks (\MellaDor\IXVEVO Support Assistant).
<Assembly: AssemblyTitle("HPWarrantyChecker")>
<Assembly: AssemblyDescription("Warranty reminder")>
<Assembly: AssemblyCompany("MellaDor")>
<Assembly: AssemblyProduct("HPWarrantyChecker")>
<Assembly: ComVisible(False)>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
