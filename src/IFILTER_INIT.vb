' Bit flags for IFilter.Init; each is a distinct power of two, so they combine with Or.
Option Explicit On 
Option Strict On

<Flags()> _
Public Enum IFILTER_INIT
	CANON_PARAGRAPHS = 1
	HARD_LINE_BREAKS = 2
	CANON_HYPHENS = 4
	CANON_SPACES = 8
	APPLY_INDEX_ATTRIBUTES = &H10 ' &H10 (16)
	APPLY_CRAWL_ATTRIBUTES = &H100 ' &H100 (256)
	APPLY_OTHER_ATTRIBUTES = &H20 ' &H20 (32)
	INDEXING_ONLY = &H40 ' &H40 (64)
	SEARCH_LINKS = &H80 ' &H80 (128)
	FILTER_OWNED_VALUE_OK = &H200 ' &H200 (512)
End Enum
