Imports System.Reflection

<Assembly: AssemblyTitle("ZalteRex.BusinessLogic.Operations")> 
<Assembly: AssemblyDescription("CalleRa Projects Business Logic Assembly")> 

<Assembly: AssemblyVersion("4.0.16.1")> 
