Imports VB = Microsoft.VisualBasic

Module m_miscTool

    Public m_sEntrySeparator As String = ""

    Private Function IsErrorOnStringOrCollection(ByVal o As Object, sTexte As String) As Boolean
        Dim sResult As String = ""

        Select Case o.GetType.Name
            Case "Collection"
                ' Est-ce un message d'erreur ?
                ' qui doit étre stocké en 2eme position
                Dim c As Collection = o
                If c.Count > 0 Then
                    If c(1).GetType.Name = "String" Then
                        sResult = c(1)
                    End If
                End If
            Case "String" ' mais est-ce possible ?
                sResult = o
        End Select

        Return sResult.IndexOf(sTexte) = 0

    End Function

    ' Codes retours clients Voir direction sudoc-pnb
    ' Pas de réponse du serveur NO RESULT [ou No record ou null record] , Code 01
    ' Cet indicateur est envoyé par le serveur vers le client pour lui indiquer qu'aucune réponse n'a été trouvée lors de la recherche. (Par exemple la recherche sur un code barre qui n'existe pas)
    ' SIP ACTION_SERVER_MESSAGE Error number [AS, MS]

    Public Function IsNoResult(ByVal o As Object) As Boolean
        Return IsErrorOnStringOrCollection(o, "¤-NO RESULT")
    End Function

    ' Numéro d'emprunteur inexistant ACCOUNT EXPIRED, Code 04
    ' Cet indicateur est envoyé par le serveur vers le client pour lui indiquer que le numéro de lecteur n'existe pas 
    ' ACTION_SERVER_MESSAGE Error number [AS, MS]

    Public Function IsAccountExpired(ByVal o As Object) As Boolean
        Return IsErrorOnStringOrCollection(o, "¤-ACCOUNT EXPIRED")
    End Function

    ' Lecteur non actif (aucun droit d'accès au service prêt ) NO LOAN, Code 06
    ' Cet indicateur est envoyé par le serveur vers le client pour lui indiquer que le lecteur existe bien mais n'est pas actif ou n'a aucun droit pour l'utilisation des prêts Aleph.

    Public Function IsNoLoan(ByVal o As Object) As Boolean
        Return IsErrorOnStringOrCollection(o, "¤-NO LOAN")
    End Function

    ' Mot de passe invalide [PASSWORD INVALID], Code 06 
    ' Cet indicateur est envoyé par le serveur vers le client pour lui indiquer que lors de la recherche d'un numéro de lecteur, le mot de passe reçu ne correspond pas à la table emprunteur. 
    ' Recherche dans la table emprunteur ? SIP LOGIN USER_ID 

    ' Cet indicateur est envoyé par le serveur vers le client pour lui indiquer que plusieurs lecteurs sont rentrés en correspondance avec la recherche du code barre Lecteur envoyé par le client. 
    ' SIP ACTION_SERVER_MESSAGE Error number [AS, MS]

    ' Code 09 : levée de nom NP....

    Public Function IsToManyResult(ByVal o As Object) As Boolean
        Return IsErrorOnStringOrCollection(o, "¤-TOO MANY RESULT")
    End Function

    ' Autre message d'erreur
    ' --------------------
    Public Function IsError(ByVal o As Object) As Boolean
        Return IsErrorOnStringOrCollection(o, "¤-")

    End Function


    ' Convertit une chaine de caractère en une collection,
    ' afin de standardiser les résultats de la fonction Supfind()
    Public Function StringToCollection(ByVal s As String) As Object
        Dim oResult As New Collection
        oResult.Add(s)
        Return oResult
    End Function

    Public Function TrimField(ByVal sField As String) As String
        ' Controle longueur des valeurs
        ' Supprime les valeurs à 0 et les espaces
        Dim sSep As String = m_sEntrySeparator
        Dim aEntries() As String = sField.Split(sSep)
        Dim oEntries As New Collection
        Dim i As Integer
        For i = 0 To aEntries.Length - 1
            Dim s As String = aEntries(i).Trim
            If s.Length > 0 Then
                oEntries.Add(s)
            End If
        Next

        ' Regroupe les valeurs en supprimant les valeurs == 0
        Dim sResult As String = ""
        For Each sEntry As String In oEntries
            If sResult.Length > 0 Then sResult &= sSep
            sResult &= sEntry
        Next

        Return sResult

    End Function

    Public Function Entries(sField As String, Optional sChp As String = "") As Collection


        If sChp = "InfoExemplaire" Then
            Return InfoExemplaire(sField)
        End If
        If sChp = "DroitEmprunteur" Then
            Return DroitEmprunteur(sField)
        End If

        Dim aEntries() As String = sField.Split(m_sEntrySeparator)
        Dim oEntries As New Collection
        Dim i As Integer
        For i = 0 To aEntries.Length - 1
            Dim s As String = aEntries(i).Trim
            ' A value given twice is kept once, under its own key.
            If s.Length > 0 And Not oEntries.Contains(s) Then
                oEntries.Add(s, s)
            End If
        Next

        Return oEntries
    End Function

#Region "InfoExemplaire"

    '----------------------------------------------------------------------------------
    ' j:Sudoc - exemplaire :  
    ' Information sur les exemplaires d'un objet physique
    ' Redéfinition interne du format fixe
    ' Les sous-champs suivants sont définis :
    ' _codebar - Code-barre [nomissduplacement]
    ' _cote - Cote
    ' _pret - Statut des prêts : PretPermanent ':D' ou Prêtable ':A' ou ,'NonPretable':F' ou 'SurPlace' ':H' ou, 'Réservable' ':Q'  'Statut des réservations : A,D,E,G,H,I,P,S,T,V
    '
    ' zz88 _3Tome 1_9250004216 : NP :
    '
    Public Function InfoExemplaire(sField As String) As Collection
        Dim oEntries As New Collection
        Dim aEntries() As String = sField.Split(m_sEntrySeparator)
        Dim i As Integer
        For i = 0 To aEntries.Length - 1
            Dim s As String = aEntries(i).Trim
            If s.Length > 0 Then
                ' Séparation des sous-champs
                Dim aSsChp() As String = Split(s, " : ")
                If aSsChp.Length = 3 Or aSsChp.Length = 2 Then
                    Dim sCodeBarre As String = aSsChp(0).Trim
                    ' A barcode given twice keeps its first entry.
                    If sCodeBarre.Length > 0 And Not oEntries.Contains(sCodeBarre) Then
                        ' Définition du sous-champ
                        Dim oSsChp As New Collection
                        oSsChp.Add(aSsChp(0), "_CODE")
                        oSsChp.Add(aSsChp(1), "_COTE")
                        If aSsChp.Length = 3 Then
                            oSsChp.Add(aSsChp(2), "_PRET")
                        End If
                        oEntries.Add(oSsChp, sCodeBarre)
                    End If
                End If
            End If
        Next

        Return oEntries
    End Function

    Public Function DroitEmprunteur(sField As String) As Collection
        Dim oEntries As New Collection
        ' Le droit emprunteur correspond au centre de groupe
        ' Séparation des entrées
        Dim aEntries() As String = sField.Split(m_sEntrySeparator)
        Dim i As Integer
        For i = 0 To aEntries.Length - 1
            Dim s As String = aEntries(i).Trim
            If s.Length > 0 Then
                ' Séparation des sous-champs
                Dim aSsChp() As String = Split(s, " : ")
                If aSsChp.Length = 2 Then
                    Dim sCentre As String = aSsChp(0).Trim
                    Dim sGroupe As String = aSsChp(1).Trim
                    ' A centre given twice keeps its first group.
                    If sCentre.Length > 0 And sGroupe.Length > 0 And Not oEntries.Contains(sCentre) Then
                        Dim oSsChp As New Collection
                        oSsChp.Add(sCentre, "_CENTRE")
                        oSsChp.Add(sGroupe, "_GROUPE")
                        oEntries.Add(oSsChp, sCentre)
                    End If
                End If
            End If
        Next
        Return oEntries

    End Function

    Public Function IsInfoExemplaire(ByVal yVal As Object, sChp As String) As Boolean

        If sChp = "InfoExemplaire" Then

            If yVal.GetType.Name = "Collection" Then
                Dim c As Collection = yVal
                If c.Contains("_CODE") And c.Contains("_COTE") Then
                    Return True
                End If
            End If
        End If
        Return False

    End Function

    '
    ' SetEntries
    '
    ' Convertit une entrée renvoyée par la fonction Supfind() en une chaine
    ' de caractéres unique, par exemple pour écrire des données dans une base Excel
    '
    Public Function SetEntries(ByVal xVal As Object, sChp As String) As String
        Dim sResult As String = ""
        Dim o As Object
        Dim sVal As String
        Select Case xVal.GetType.Name
            Case "String"
                sResult = xVal
                sResult = sResult.Trim

            Case "Collection"
                If IsInfoExemplaire(xVal, sChp) Then
                    ' --------------------------------------------
                    '                InfoExemplaire
                    ' --------------------------------------------  
                    For Each o In xVal
                        If sResult.Length > 0 Then sResult &= " : "
                        sResult &= o
                    Next
                Else
                    ' --------------------------------------------
                    '          Collection d'entrées SUMA
                    ' --------------------------------------------  
                    For Each o In xVal
                        sVal = SetEntries(o, sChp)
                        If sVal.Length > 0 Then
                            If sResult.Length > 0 Then sResult &= m_sEntrySeparator
                            sResult &= sVal
                        End If
                    Next
                End If
            Case Else
                sResult = "'" & xVal.GetType.Name & "'"
        End Select

        Return sResult
    End Function


#End Region

    Public Function stringify(x As Object) As String
        Dim sType As String
        Dim s As String
        Dim c As Object
        s = ""
        sType = x.GetType.Name
        Select Case sType
            Case "String"
                s = """" & x & """"
            Case "Collection"
                For Each c In x
                    If s.Length > 0 Then
                        s = s & ","
                    End If
                    s = s & stringify(c)
                Next
                s = "[" & s & "]"
            Case Else
                s = "'" & x.GetType.Name & "'"
        End Select
        Return s
    End Function


    Public Function Accent850(s As String) As String
        Return s

    End Function

    ' Supprime matérielle des caractères accentués dans la chaine de caractères s
    ' Même technique que "MovLib"
    Public Function Accent850_OK(ByVal s As String) As String
        s = s.Replace("¡", "?")
        s = s.Replace("¢", "?")
        s = s.Replace("£", "?")
        s = s.Replace("¤", "?")
        s = s.Replace("¥", "?")
        s = s.Replace("¦", "?")
        s = s.Replace("§", "?")
        s = s.Replace("¨", "?")
        s = s.Replace("©", "?")
        s = s.Replace("ª", "?")
        s = s.Replace("«", "?")
        s = s.Replace("¬", "?")
        s = s.Replace(ChrW(&HA0), "?")
        s = s.Replace("®", "?")
        s = s.Replace("¯", "?")
        s = s.Replace("°", "?")
        s = s.Replace("±", "?")
        s = s.Replace("²", "?")
        s = s.Replace("³", "?")
        s = s.Replace("´", "?")
        s = s.Replace("µ", "?")
        s = s.Replace("¶", "?")
        s = s.Replace("·", "?")
        s = s.Replace("¸", "?")
        s = s.Replace("¹", "?")
        s = s.Replace("º", "?")
        s = s.Replace("»", "?")
        s = s.Replace("¼", "?")
        s = s.Replace("½", "?")
        s = s.Replace("¾", "?")
        s = s.Replace("¿", "?")
        s = s.Replace("À", "A")
        s = s.Replace("Á", "A")
        s = s.Replace("Â", "A")
        s = s.Replace("Ã", "A")
        s = s.Replace("Ä", "A")
        s = s.Replace("Å", "A")
        s = s.Replace("Æ", "AE")
        s = s.Replace("Ç", "C")
        s = s.Replace("È", "E")
        s = s.Replace("É", "E")
        s = s.Replace("Ê", "E")
        s = s.Replace("Ë", "E")
        s = s.Replace("Ì", "I")
        s = s.Replace("Í", "I")
        s = s.Replace("Î", "I")
        s = s.Replace("Ï", "I")
        s = s.Replace("Ð", "D")
        s = s.Replace("Ñ", "N")
        s = s.Replace("Ò", "O")
        s = s.Replace("Ó", "O")
        s = s.Replace("Ô", "O")
        s = s.Replace("Õ", "O")
        s = s.Replace("Ö", "O")
        s = s.Replace("×", "?")
        s = s.Replace("Ø", "O")
        s = s.Replace("Ù", "U")
        s = s.Replace("Ú", "U")
        s = s.Replace("Û", "U")
        s = s.Replace("Ü", "U")
        s = s.Replace("Ý", "Y")
        s = s.Replace("Þ", "?")
        s = s.Replace("ß", "B")
        s = s.Replace("à", "a")
        s = s.Replace("á", "a")
        s = s.Replace("â", "a")
        s = s.Replace("ã", "a")
        s = s.Replace("ä", "a")
        s = s.Replace("å", "a")
        s = s.Replace("æ", "ae")
        s = s.Replace("ç", "c")
        s = s.Replace("è", "e")
        s = s.Replace("é", "e")
        s = s.Replace("ê", "e")
        s = s.Replace("ë", "e")
        s = s.Replace("ì", "i")
        s = s.Replace("í", "i")
        s = s.Replace("î", "i")
        s = s.Replace("ï", "i")
        s = s.Replace("ð", "d")
        s = s.Replace("ñ", "n")
        s = s.Replace("ò", "o")
        s = s.Replace("ó", "o")
        s = s.Replace("ô", "o")
        s = s.Replace("õ", "o")
        s = s.Replace("ö", "o")
        s = s.Replace("÷", "?")
        s = s.Replace("ø", "o")
        s = s.Replace("ù", "u")
        s = s.Replace("ú", "u")
        s = s.Replace("û", "u")
        s = s.Replace("ü", "u")
        s = s.Replace("ý", "y")
        s = s.Replace("þ", "b")
        s = s.Replace("ÿ", "y")
        Return s
    End Function


    ' $cv(sChp, sVal)
    ' Fonction de création des Filtre de requête
    ' Renvoie "" si pas de champ
    Public Function CV(ByVal sChp As String, ByVal sVal As String) As String
        If sChp.Length = 0 Then
            Return ""
        End If
        If sChp.IndexOf(" ") <> -1 Then
            sChp = """" & sChp & """"
        End If
        sVal = """" & sVal & """"
        Return sChp & " =" & sVal
    End Function

    Public Function CVorV(ByVal sChp As String, ByVal sVal1 As String, ByVal sVal2 As String) As String
        If sChp.Length = 0 Then
            Return ""
        End If
        If sChp.IndexOf(" ") <> -1 Then
            sChp = """" & sChp & """"
        End If
        sVal1 = """" & sVal1 & """"
        sVal2 = """" & sVal2 & """"
        Return sChp & " =" & sVal1 & " / =" & sVal2
    End Function

    ' Création des filtre de requête
    Public Function F_CV(ByVal sChp As String, ByVal sVal As String) As String
        Return "Find( " & CV(sChp, sVal) & " )"
    End Function

    Public Function F_CV_AND_CV(ByVal sChp1 As String, ByVal sVal1 As String, ByVal sChp2 As String, ByVal sVal2 As String) As String
        Return "Find( " & CV(sChp1, sVal1) & " AND " & CV(sChp2, sVal2) & ")"
    End Function
    '
    ' F_CCV( [Clé de recherche] = [Valeur1] / = [Valeur2] )
    '
    Public Function F_CV_AND_CVorV(ByVal sChp1 As String, ByVal sVal1 As String, ByVal sChp2 As String, ByVal sVal2 As String, ByVal sVal3 As String) As String
        Return "Find( " & CV(sChp1, sVal1) & " AND " & CVorV(sChp2, sVal2, sVal3) & ")"
    End Function

    Public Function F_prets_en_cours_par_code_emprunteur(ByVal sCodeEmprunteur As String) As String
        Return F_CV_AND_CVorV("Code emprunteur", sCodeEmprunteur, "EtatDoc", "En prêt", "Prêt permanent")

    End Function

    Public Function F_prets_en_cours_par_code_barre(ByVal sCodeBarre As String) As String
        Return F_CV_AND_CVorV("Code barre objet", sCodeBarre, "EtatDoc", "En prêt", "Prêt permanent")

    End Function

End Module
