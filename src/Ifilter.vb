' Managed declaration of the COM IFilter interface, bound to its fixed GUID and deriving only from
' IUnknown. PreserveSig on every method means failures come back as IFilterReturnCodes values
' instead of exceptions, so each result must be checked; Init comes first, then GetChunk, whose
' current chunk GetText or GetValue read.
Option Explicit On 
Option Strict On

Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("89BCB740-6119-101A-BCB7-00DD010655AF")> _
Public Interface IFilter
	<PreserveSig()> _
	Function Init(ByVal grfFlags As IFILTER_INIT, ByVal cAttributes As Integer, ByVal aAttributes As IntPtr, ByRef pdwFlags As IFILTER_FLAGS) As IFilterReturnCodes 
       <PreserveSig()> _
	Function GetChunk(ByRef pStat As STAT_CHUNK) As IFilterReturnCodes 
       <PreserveSig()> _
	Function GetText(ByRef pcwcBuffer As Integer, <Out, MarshalAs(UnmanagedType.LPArray)> ByVal awcBuffer() As Char) As IFilterReturnCodes 
       <PreserveSig()> _
	Function GetValue(ByRef PropVal As IntPtr) As IFilterReturnCodes 
       <PreserveSig()> _
	Function BindRegion(ByRef origPos As FILTERREGION, ByRef riid As Guid, ByRef ppunk As Object) As IFilterReturnCodes 
End Interface
