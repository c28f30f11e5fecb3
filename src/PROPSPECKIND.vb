' Selects the valid PROPSPECUNION member: LPWSTR is 0, PROPID is 1.
Option Explicit On 
Option Strict On

Public Enum PROPSPECKIND
	LPWSTR
	PROPID
End Enum
