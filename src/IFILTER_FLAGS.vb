' Output flags from IFilter.Init, a bit set with a single defined bit.
Option Explicit On 
Option Strict On

Imports System

<Flags()> _
Public Enum IFILTER_FLAGS
	IFILTER_FLAGS_OLE_PROPERTIES = 1
End Enum
