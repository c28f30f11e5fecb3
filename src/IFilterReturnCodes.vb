Option Explicit On 
Option Strict On

''' <summary>
''' HRESULT values returned by IFilter; each must equal its Windows SDK value.
''' </summary>
Public Enum IFilterReturnCodes
	S_OK = 0
	FILTER_E_END_OF_CHUNKS = &H80041700
	FILTER_E_NO_MORE_TEXT = &H80041701
	FILTER_E_EMBEDDING_UNAVAILABLE = &H80041707
	FILTER_E_LINK_UNAVAILABLE = &H80041708
	FILTER_S_LAST_TEXT = &H41709
End Enum
