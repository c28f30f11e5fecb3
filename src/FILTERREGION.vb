' Chunk id, start and extent in characters, laid out sequentially for native interop.
Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)> _
Public Structure FILTERREGION
	Dim idChunk As UInteger
	Dim cwcStart As UInteger
	Dim cwcExtent As UInteger
End Structure
