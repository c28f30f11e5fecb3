' One chunk description from IFilter.GetChunk; both enum fields marshal as 4-byte unsigned values
' to match the native layout.
Option Explicit On 
Option Strict On

Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)> _
Public Structure STAT_CHUNK
	Dim idChunk As Integer
	<MarshalAs(UnmanagedType.U4)> Dim breakType As CHUNK_BREAKTYPE
	<MarshalAs(UnmanagedType.U4)> Dim flags As CHUNKSTATE
	Dim locale As Integer
	Dim attribute As FULLPROPSPEC
	Dim idChunkSource As Integer
	Dim cwcStartSource As Integer
	Dim cwcLenSource As Integer
End Structure
