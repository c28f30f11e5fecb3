' Flag values marking whether a chunk carries text or a property value.
Option Explicit On 
Option Strict On

Public Enum CHUNKSTATE
	CHUNK_TEXT = 1
	CHUNK_VALUE = 2
	CHUNK_FILTER_OWNED_VALUE = 4
End Enum
