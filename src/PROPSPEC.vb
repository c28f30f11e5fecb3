Option Explicit On 
Option Strict On

Imports System
Imports System.Runtime.InteropServices

''' <summary>
''' ulKind says whether propid or lpwstr identifies the property.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Structure PROPSPEC
	Dim ulKind As PROPSPECKIND
	Dim propid As UInteger
	Dim lpwstr As IntPtr
End Structure
