' Property set GUID followed by a PROPSPEC, in native sequential order.
Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)> _
Public Structure FULLPROPSPEC
	Dim guidPropSet As System.Guid
	Dim psProperty As PROPSPEC
End Structure
