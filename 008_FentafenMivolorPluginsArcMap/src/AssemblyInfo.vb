Imports System.Reflection
<Assembly: AssemblyTitle("ArcMap 10.x Plugin")> 
<Assembly: AssemblyVersion("4.0.17.0")>
