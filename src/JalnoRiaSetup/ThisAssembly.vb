Imports System.Reflection

<Assembly: AssemblyDescription("Setup for the NORRETRA 3MF CLEANER")>
