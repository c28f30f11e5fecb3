''' <summary>
''' Shared helpers that MarcFichier uses for record separators and instance ids. The module also
''' provides XML text escaping and a pair of conversions between single accented letters and
''' two-character sequences of a mark character followed by the base letter. DiacToAnsi turns the
''' pairs AnsiToDiac writes back into the accented letters, for the uppercase and lowercase vowels
''' and c listed in both.
''' </summary>
Module MarcMisc

    ''' <summary>
    ''' ASCII control characters 31, 30 and 29. MarcFichier splits raw text on g_sIs3, which ends
    ''' each record.
    ''' </summary>
    Public g_sIs1 As String = Chr(&H1F)  ' US : Unit separator
    Public g_sIs2 As String = Chr(&H1E)  ' RS : Record separator
    Public g_sIs3 As String = Chr(&H1D)  ' GS : Group separator


    '********************************************************************************
    ' Return unique ID
    '   - > return ID
    Public Function GetUid() As Integer
        ' Static keeps the value between calls for the whole process, so ids start at 1 and rise
        ' by one per call. Past 2147483647 the increment raises an overflow error.
        Static lUid As Integer = 0
        lUid += 1
        Return (lUid)
    End Function

    '********************************************************************************
    ' Escape string for XML
    '   - sTexte : string - string to escape
    '   - > return escaped string
    Public Function EscapeXML(sTexte As String) As String
        ' & must be replaced first; otherwise the & in the new &lt; and &gt; entities would be
        ' escaped again.
        Return sTexte.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    '********************************************************************************
    ' Convert ANSI to Diac
    '   - sStr : String  - string without diac
    '   - > return string with diac
    Public Function AnsiToDiac(ByVal sStr As String) As String
        ' Each of these five single characters is written before the base letter in place of its
        ' accent, and DiacToAnsi reads the same characters back.
        Dim ANSI_AIGU As String = "Â"
        Dim ANSI_GRAVE As String = "Á"
        Dim ANSI_CIRCONFLEXE As String = "Ã"
        Dim ANSI_TREMA As String = "È"
        Dim ANSI_CEDILLE As String = "Ð"

        ' Placeholders come first because the mark characters are themselves accented letters
        ' handled below. Replacing "Á" directly with "ÂA" would let the later rule for "Â" rewrite
        ' that mark. Tracing "é": it becomes "[[AIGU]]e", then "Âe".
        sStr = sStr.Replace("Á", "[[AIGU]]A")
        sStr = sStr.Replace("É", "[[AIGU]]E")
        sStr = sStr.Replace("Í", "[[AIGU]]I")
        sStr = sStr.Replace("Ó", "[[AIGU]]O")
        sStr = sStr.Replace("Ú", "[[AIGU]]U")
        sStr = sStr.Replace("À", "[[GRAVE]]A")
        sStr = sStr.Replace("È", "[[GRAVE]]E")
        sStr = sStr.Replace("Ì", "[[GRAVE]]I")
        sStr = sStr.Replace("Ò", "[[GRAVE]]O")
        sStr = sStr.Replace("Ù", "[[GRAVE]]U")
        sStr = sStr.Replace("Â", "[[CIRCONFLEXE]]A")
        sStr = sStr.Replace("Ê", "[[CIRCONFLEXE]]E")
        sStr = sStr.Replace("Î", "[[CIRCONFLEXE]]I")
        sStr = sStr.Replace("Ô", "[[CIRCONFLEXE]]O")
        sStr = sStr.Replace("Û", "[[CIRCONFLEXE]]U")
        sStr = sStr.Replace("Ä", "[[TREMA]]A")
        sStr = sStr.Replace("Ë", "[[TREMA]]E")
        sStr = sStr.Replace("Ï", "[[TREMA]]I")
        sStr = sStr.Replace("Ö", "[[TREMA]]O")
        sStr = sStr.Replace("Ü", "[[TREMA]]U")
        sStr = sStr.Replace("Ç", "[[CEDILLE]]C")

        sStr = sStr.Replace("á", "[[AIGU]]a")
        sStr = sStr.Replace("é", "[[AIGU]]e")
        sStr = sStr.Replace("í", "[[AIGU]]i")
        sStr = sStr.Replace("ó", "[[AIGU]]o")
        sStr = sStr.Replace("ú", "[[AIGU]]u")
        sStr = sStr.Replace("à", "[[GRAVE]]a")
        sStr = sStr.Replace("è", "[[GRAVE]]e")
        sStr = sStr.Replace("ì", "[[GRAVE]]i")
        sStr = sStr.Replace("ò", "[[GRAVE]]o")
        sStr = sStr.Replace("ù", "[[GRAVE]]u")
        sStr = sStr.Replace("â", "[[CIRCONFLEXE]]a")
        sStr = sStr.Replace("ê", "[[CIRCONFLEXE]]e")
        sStr = sStr.Replace("î", "[[CIRCONFLEXE]]i")
        sStr = sStr.Replace("ô", "[[CIRCONFLEXE]]o")
        sStr = sStr.Replace("û", "[[CIRCONFLEXE]]u")
        sStr = sStr.Replace("ä", "[[TREMA]]a")
        sStr = sStr.Replace("ë", "[[TREMA]]e")
        sStr = sStr.Replace("ï", "[[TREMA]]i")
        sStr = sStr.Replace("ö", "[[TREMA]]o")
        sStr = sStr.Replace("ü", "[[TREMA]]u")
        sStr = sStr.Replace("ç", "[[CEDILLE]]c")

        ' Placeholders become mark characters only after every letter rule has run, so no mark
        ' gets rewritten again.
        sStr = sStr.Replace("[[AIGU]]", ANSI_AIGU)
        sStr = sStr.Replace("[[GRAVE]]", ANSI_GRAVE)
        sStr = sStr.Replace("[[CIRCONFLEXE]]", ANSI_CIRCONFLEXE)
        sStr = sStr.Replace("[[TREMA]]", ANSI_TREMA)
        sStr = sStr.Replace("[[CEDILLE]]", ANSI_CEDILLE)

        ' ° becomes Ê, which is free here because every literal Ê was already converted above.
        ' Character 160 becomes an ordinary space, which DiacToAnsi does not restore.
        sStr = sStr.Replace("°", "Ê")
        sStr = sStr.Replace(Chr(160), " ")

        Return sStr
    End Function

    '********************************************************************************
    ' Convert Diac to ANSI
    '   - sStr : String  - string with diac 
    '   - > return string without diac
    Public Function DiacToAnsi(ByVal sStr As String) As String
        ' Reverse of AnsiToDiac: an accent char followed by its base letter becomes one accented
        ' letter, for example "Âe" becomes "é". The Ê that AnsiToDiac writes for ° goes back
        ' first, so the Ê made from "ÃE" below is kept.
        sStr = sStr.Replace("Ê", "°")
        ' Uppercase pairs come first. A rule matches only a mark immediately followed by its
        ' listed letter, so a mark before any other character is left as it is.
        sStr = sStr.Replace("ÂA", "Á")
        sStr = sStr.Replace("ÂE", "É")
        sStr = sStr.Replace("ÂI", "Í")
        sStr = sStr.Replace("ÂO", "Ó")
        sStr = sStr.Replace("ÂU", "Ú")
        sStr = sStr.Replace("ÁA", "À")
        sStr = sStr.Replace("ÁE", "È")
        sStr = sStr.Replace("ÁI", "Ì")
        sStr = sStr.Replace("ÁO", "Ò")
        sStr = sStr.Replace("ÁU", "Ù")
        sStr = sStr.Replace("ÃA", "Â")
        sStr = sStr.Replace("ÃE", "Ê")
        sStr = sStr.Replace("ÃI", "Î")
        sStr = sStr.Replace("ÃO", "Ô")
        sStr = sStr.Replace("ÃU", "Û")
        sStr = sStr.Replace("ÈA", "Ä")
        sStr = sStr.Replace("ÈE", "Ë")
        sStr = sStr.Replace("ÈI", "Ï")
        sStr = sStr.Replace("ÈO", "Ö")
        sStr = sStr.Replace("ÈU", "Ü")
        sStr = sStr.Replace("ÐC", "Ç")

        ' Lowercase pairs use the same five marks. A mark before a letter not listed, such as
        ' "Ây", stays as two characters.
        sStr = sStr.Replace("Âa", "á")
        sStr = sStr.Replace("Âe", "é")
        sStr = sStr.Replace("Âi", "í")
        sStr = sStr.Replace("Âo", "ó")
        sStr = sStr.Replace("Âu", "ú")
        sStr = sStr.Replace("Áa", "à")
        sStr = sStr.Replace("Áe", "è")
        sStr = sStr.Replace("Ái", "ì")
        sStr = sStr.Replace("Áo", "ò")
        sStr = sStr.Replace("Áu", "ù")
        sStr = sStr.Replace("Ãa", "â")
        sStr = sStr.Replace("Ãe", "ê")
        sStr = sStr.Replace("Ãi", "î")
        sStr = sStr.Replace("Ão", "ô")
        sStr = sStr.Replace("Ãu", "û")
        sStr = sStr.Replace("Èa", "ä")
        sStr = sStr.Replace("Èe", "ë")
        sStr = sStr.Replace("Èi", "ï")
        sStr = sStr.Replace("Èo", "ö")
        sStr = sStr.Replace("Èu", "ü")
        sStr = sStr.Replace("Ðc", "ç")

        Return sStr
    End Function

End Module
