' Break kinds before a chunk, numbered 0 to 4: none, word, sentence, paragraph, chapter.
Option Explicit On 
Option Strict On

Public Enum CHUNK_BREAKTYPE
	CHUNK_NO_BREAK
	CHUNK_EOW
	CHUNK_EOS
	CHUNK_EOP
	CHUNK_EOC
End Enum
