Option Explicit On 
Option Strict On

Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' ulKind says whether propid or lpwstr identifies the property. The two share one place, as in
''' the native union, which follows ulKind at a pointer's alignment.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure PROPSPEC
	Dim ulKind As PROPSPECKIND
	Dim union As PROPSPECUNION
End Structure

''' <summary>
''' The union of PROPSPEC: the property's id or a pointer to its name, at the same offset.
''' </summary>
<StructLayout(LayoutKind.Explicit)> _
Public Structure PROPSPECUNION
	<FieldOffset(0)> Dim propid As UInteger
	<FieldOffset(0)> Dim lpwstr As IntPtr
End Structure
