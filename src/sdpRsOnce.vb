Public Class sdpRsOnce
    ' ****
    ' ici on utilise un tableau contenant l'objet rs, et, si le tableau est vide, 
    ' on le remplit. La présence d'une seconde dimension sert de flag pour indiquer 
    ' la présence d'un objet rs non libéré (flag initialisé à True par newRecordset),
    ' ceci est especiellement utile en cas de crash de l'appli (lors de la mise au
    ' point du code), si l'objet rs reste ouvert ste flag indique clairement 
    ' l'anomalie
    ' (le champs dim est inutilisé)
    '
    ' ****
    ' 15/09/08
    ' - sdpRs été renommé en sdpRsOnce
    ' - la classe est dotée d'un constructeur: M_SNAME, M_SPATH, M_SPASS  sont
    '   maintenant des GLOBAL, affectées une fois dans init(). 
    ' - MODULE MSDPRS: fournit des fonctions (NewRecordSet, Insert,..) par lesquelles 
    '   sont lancées les requetes SQL
    ' - bien que (ici) les fonctions n'aient pas directement de valeur ajoutée, le caractère
    '   générique du module MSDPRS fourni une couche supplémentaire entre la base des
    '   données et le code appelant (unique point d'entrée pour les requêtes SQL).
    '   De plus, la génération d'erreur peut être centralisée dans MSDPRS
    ' - GetEntries renvoie une Collection d'un ou plusieurs éléments
    '   On peut donc écrire: GetEntry => GetEntries
    '   exemple: Debug("Asso en charge: {0}",PopAssoCharge.GetEntries(...)(1))
    ' - SetField: extension au champs vide avec un Collenction vide (sera affecté à NULL)
    ' - sFind peut etre le nom d'un index, ex: "IndexFindEol" (rstbl_eol.l15_find), ou bien
    '   le nom réel d'un champs, idem: "l15_find"
    '099 15/09/08:   SetField, assigne M_SFIND
    '                UpdateClose(sFind) msgErr si M_SFIND<>sFind

    Private m_app As Object = Nothing ' Application, contient m_sName, m_sPath, m_sPass
    Private m_sName As String = ""     ' Index name, dans m_app.m_sniw334 (ex:"IndexFindZibZp")
    Private m_sPath As String = ""     ' pas utilisé ici (mais next au dessus)
    Private m_sPass As String = ""     ' pas utilisé ici (mais next au dessus)
    Private m_rs As Object = Nothing   ' l'objet Recordset ouvert (non initialisé)
    ''' <summary>
    ''' Key of the open record. UpdateClose writes only when called with this same key.
    ''' </summary>
    Private m_sFind As String = ""
    '
    '------------------------------------------------------------------------------
    '   Objet "sdpRsOnce", a utiliser avec, ex: 
    '       Dim m_RsAssoLibZaInd As New sdpRsOnce()
    '       m_RsAssoLibZaInd.Init(m_app, "RsAssoLibZaInd", sPath)
    '       Debug(m_RsAssoLibZaInd.GetEntry("123", "asso"))
    '------------------------------------------------------------------------------
    ' Objet non thread-safe, il ne peut y avoir de transauction de plus d'une serie
    ' OPEN, GET*..., CLOSE=>UPDATE à la fois, donc un seul objet m_Rs
    ' et donc pas de m_LRsLocked nécessaire
    '
    ' Cette construction génére obligatoirement une requete sql "Select par le champ 
    ' indexé souhaité. Bien que l'on puisse aussi ajouter le code SQL: WHERE LIBELLE
    ' 'STARTING WITH xxx' qui optimisent la requête (voir MRsSql SqlSearchStartWith),
    ' cette manière de faire n'est AMHA pas compatible avec l'intention de rendre 
    ' répétitif et simple le codage (puisqu'il doit dès lors faire intervenir ce type
    ' de requetes spéciales), donc, a voir...
    ' 18/09/08
    ' (ici donc le recours à un code SQL direct est indispensable pour la recherche de
    ' mot clef: Dim gRsMc As New MotCléTable()
    '------------------------------------------------------------------------------

    Private Function err(ByVal sMess As String) As String

        ' Every error text of this class starts with "¤-", which lets callers tell an error
        ' from a field value. Example: with m_sName "RsX", err("M_RS IS NOTHING") gives
        ' "¤-M_RS IS NOTHING [sdpRsOnce.RsX]".
        Return "¤-" & sMess & " [sdpRsOnce." & m_sName & "]"

    End Function
    '
    '------------------------------------------------------------------------------
    '   Init, destruction de l'objet
    '------------------------------------------------------------------------------
    '
    Public Function Init(ByVal app As Object, ByVal sName As String, ByVal sPath As String, Optional sPass As String = "") As String

        ' The fields are stored before the checks so that err() can name m_sName even when app
        ' is Nothing.
        m_app = app
        m_sName = sName
        m_sPath = sPath
        m_sPass = sPass
        '
        If (m_app Is Nothing) Then Return err("M_APP IS NOTHING")

        ' m_app is late-bound, so newRecordset is resolved at run time and a missing member
        ' raises an exception here.
        m_rs = m_app.newRecordset(m_sName, m_sPath, m_sPass)
        If (m_rs Is Nothing) Then Return err("M_RS IS NOTHING")
        '
        Return ""
        '
    End Function
    '
    Public Function Free() As Boolean

        Trace.WriteLine("rs.Free")
        ' Free may be called repeatedly; later calls find M_Rs Nothing and return True.
        If (M_Rs Is Nothing) Then Return True          ' deja freed

        If M_Rs.isOpen Then M_Rs.Close()
        ' Open, Close and UpdateClose use M_Rs without a Nothing check, so Init must be called
        ' again before reusing the object after Free.
        M_Rs = Nothing
        Trace.WriteLine("rs.Free OK")
        '
        Return True
        '
    End Function
    '
    '------------------------------------------------------------------------------
    '   Close, a priori, cette fonction n'est utilisée qu'en interne (par l'Update)
    '------------------------------------------------------------------------------
    '   09/09/09: test isOpen
    '
    Public Function Close() As String

        ' Closing an already closed recordset does nothing and leaves m_sFind unchanged.
        If Not M_Rs.isOpen Then Return ""

        M_sFind = ""

        M_Rs.Close()
        '
        Return ""
        '
    End Function
    '
    Public Function Open(ByVal sFind As String) As Object

        If (sFind = "") Then Return err("NO VALUE IN FIND, FIND '" & sFind & "'")
        '
        ' la premiere requete ouvre M_rs, les suivantes (ex: mots clefs multiples) sont ignorées
        '
        If M_Rs.isOpen Then
            ' A different key closes the open record without calling Update, so values set by
            ' SetField for the previous key are not written through this path; only
            ' UpdateClose with the matching key writes them.
            If (sFind <> m_sFind) Then
                M_Rs.Close()
            End If
        End If

        If Not M_Rs.isOpen Then
            m_sFind = sFind
            ' "AddNew" is a reserved key. It opens with empty criteria and appends a row, with
            ' no record count check. Later calls with "AddNew" reuse that same new row until
            ' UpdateClose("AddNew").
            If (sFind = "AddNew") Then
                M_rs.Open("")
                M_rs.AddNew()
            Else
                M_Rs.Open(sFind)
                M_Rs.MoveFirst()
                ' Exactly one matching record is required. Zero or several close the
                ' recordset, which clears m_sFind, and return an error, so reads and writes
                ' always target a single row.
                If (M_Rs.RecordCount = 0) Then Close() : Return err("NO RESULT, FIND '" & sFind & "'")
                If (M_Rs.RecordCount <> 1) Then Close() : Return err("TOO MANY RESULT, FIND '" & sFind & "'")
            End If
        End If
        '
        Return ""
        '
    End Function
    '
    '------------------------------------------------------------------------------
    '   Get un (champ, string), exemple: ret = o.GetField("Bateau_2_1500kg", "zib")
    '       02/11/08: remplacé Function Get() par GetField() pour eviter un
    '       conflit avec l'objet interne "Property Get" (ex de panne: dim ib as integer
    '       ib = m_ribLu.Get ("i_ordre"), 
    '       MAJ 04/12/2008: assign M_sFind
    '------------------------------------------------------------------------------
    Public Function GetField(ByVal sFind As String, ByVal sFn1 As String, Optional sFn2 As String = "", Optional sFn3 As String = "") As String

        Dim xRet As String
        xRet = Open(sFind)
        If (xRet.Length > 0) Then Return xRet

        xRet = ""
        ' Each requested field is prefixed by one space, and empty names are skipped. The Trim
        ' below removes the leading space. Example: sFn1 "a" holding "X", sFn2 "", sFn3 "c"
        ' holding "Y" give "X Y".
        If (sFn1.Length > 0) Then xRet &= " " & M_Rs.Fields.Item("" & sFn1).Value
        If (sFn2.Length > 0) Then xRet &= " " & M_Rs.Fields.Item("" & sFn2).Value
        If (sFn3.Length > 0) Then xRet &= " " & M_Rs.Fields.Item("" & sFn3).Value
        '
        xRet = xRet.Trim()
        xRet = m_miscTool.Accent850(xRet) '   est ce necessaire ? OUI !
        Return xRet
        '
    End Function
    '
    '------------------------------------------------------------------------------
    '   GetEntry 
    '       MAJ 04/12/2008: assign M_sFind
    '       16/11/09: + x As String = ""
    '------------------------------------------------------------------------------
    Public Function GetEntry(ByVal sFind As String, ByVal sFn As String, Optional ByVal bRequis As Boolean = False, Optional ByVal sDefault As String = "") As String

        Dim xRet As String
        xRet = Open(sFind)
        If (xRet.Length > 0) Then Return xRet

        If (sFn.Length > 0) Then xRet = M_Rs.Fields.Item("" & sFn).Value
        xRet = xRet.Trim()
        xRet = m_miscTool.Accent850(xRet)      '   est ce necessaire ?
        ' The default is used only when the trimmed, converted value is empty. It then goes
        ' through Entries exactly like a stored value.
        If (xRet.Length = 0 And sDefault.Length > 0) Then xRet = sDefault
        '
        ' 14/09/08: GetEntries() 
        ' 01/09/09: si sFn vide, la Collection retournée est vide
        Dim cRet As Collection = m_miscTool.Entries(xRet, sFn)

        If (cRet.Count = 0) Then
            If bRequis Then Return err("NO VALUE IN FIELD '" & sFn & "', FIND '" & sFind & "'")
            Return ""
        End If
        '
        If (cRet.Count > 1) Then Return err("TOO MANY VALUES IN FIELD '" & sFn & "', FIND '" & sFind & "'")
        '
        Return cRet(1)

    End Function
    '
    '------------------------------------------------------------------------------
    '   GetEntries
    '       16/11/09: ajout "ByVal bRequis As Boolean = False" (idem GetEntry())
    '------------------------------------------------------------------------------
    Public Function GetEntries(ByVal sFind As String, ByVal sFn As String, Optional ByVal bRequis As Boolean = False, Optional ByVal sDefault As String = "") As Collection

        Dim xRet As String
        xRet = Open(sFind)
        ' An error from Open comes back inside the returned Collection, so the caller must
        ' test the first element for the "¤-" prefix.
        If (xRet.Length > 0) Then Return m_miscTool.StringToCollection(xRet)

        xRet = ""
        If (sFn.Length > 0) Then xRet = M_Rs.Fields.Item("" & sFn).Value
        xRet = xRet.Trim()
        xRet = m_miscTool.Accent850(xRet)
        If (xRet.Length = 0 And sDefault.Length > 0) Then xRet = sDefault
        '
        Dim cRet As Collection = m_miscTool.Entries(xRet, sFn)
        '
        If (bRequis And cRet.Count = 0) Then Return m_miscTool.StringToCollection(err("NO VALUE IN FIELD '" & sFn & "', FIND '" & sFind & "'"))
        ' Unlike GetEntry, several entries are returned as they are. An empty Collection is
        ' returned when nothing is found and bRequis is False.
        Return cRet

    End Function
    '
    '------------------------------------------------------------------------------
    '   GetInteger (champ entier)
    '       16/11/09: ajout "ByVal bRequis As Boolean = False"
    '------------------------------------------------------------------------------
    Public Function GetInteger(ByVal sFind As String, ByVal sFn As String, Optional ByVal bRequis As Boolean = False, Optional ByVal sDefault As String = "") As String

        Dim xRet As String
        xRet = Open(sFind)
        If (xRet.Length > 0) Then Return xRet

        xRet = ""
        If (sFn.Length > 0) Then xRet = M_Rs.Fields.Item("" & sFn).Value
        xRet = xRet.Trim()
        xRet = m_miscTool.Accent850(xRet)
        If (xRet.Length = 0 And sDefault.Length > 0) Then xRet = sDefault
        '
        Dim cRet As Collection = m_miscTool.Entries(xRet, sFn)

        If (cRet.Count = 0) Then
            If bRequis Then Return err("NO VALUE IN FIELD '" & sFn & "', FIND '" & sFind & "'")
            Return ""
        End If

        If (cRet.Count > 1) Then Return err("TOO MANY VALUES IN FIELD '" & sFn & "', FIND '" & sFind & "'")

        ' The value is returned as text. IsNumeric is the only check, and no conversion to
        ' Integer takes place.
        If Not (IsNumeric(cRet(1))) Then Return err("VALUE IS NOT NUMERIC" _
                                                          & " IN FIELD '" & sFn & "'" _
                                                          & ", VALUE '" & cRet(1) & "'" _
                                                          & ", FIND '" & sFind & "'")
        '
        Return cRet(1)

    End Function
    '
    '------------------------------------------------------------------------------
    '   Set un champ
    '------------------------------------------------------------------------------
    Public Function SetField(ByVal sFind As String, ByVal sChp As String, ByVal xVal As Object) As String

        Dim xRet As String
        xRet = Open(sFind)
        If (xRet.Length > 0) Then Return xRet

        Dim sVal As String = m_miscTool.SetEntries(xVal, sChp)
        ' The new value stays pending until UpdateClose is called with the same sFind.
        M_Rs.Fields.Item("" & sChp).Value = sVal
        ' M_sFind est assigné par ce Open
        Return ""
        '
    End Function
    '
    '------------------------------------------------------------------------------
    '   Update et close
    '------------------------------------------------------------------------------
    Public Function UpdateClose(ByVal sFind As String) As String
        '
        If Not M_Rs.isOpen Then Return err("CLOSED YET, FIND '" & sFind & "'")
        '
        If (sFind <> m_sFind) Then Return err("NOT ON THE RECORD, FIND '" & sFind & "', M_SFIND '" & m_sFind & "'")
        ' Update must come before Close. The key check above ensures that only the record
        ' opened with this same sFind is written.
        M_Rs.Update()
        Close()
        Return ""
        '
    End Function

End Class
