' Implements the access-control rules for card readers by building SQL strings and running them
' through BDD. It decides whether a host may pass a reader by checking the association, time
' grids, presence, opposition and quota, and it also prices a pass and counts passes. Recording a
' pass writes the journal rows and an ACC_Passage row, then adjusts the present count of every
' grouping that holds the reader through AjoutSuppressionPresence; DeletePassage reverses both.
' Refused passes are written by SaveAnomalie, and each pass count here leaves them out by
' filtering on Passage_Refus = False. Most query failures show a message box and return a neutral
' value such as False, 0 or -1.
Option Strict Off
Option Explicit On

Imports System.Resources
Imports System.Drawing
Imports System.Windows.Forms

Imports VELRELIA.Database
Imports VELRELIA.Ressources
Imports VELRELIA.Conversion
Imports VELRELIA.DateTime
Imports VELRELIA.Graphisme

Public Class Acces

  Private Shared rmAnomalie As ResourceManager = New ResourceManager("VELRELIA.Ressources.Anomalie", GetType(Ressources.Ressources).Assembly)
  ''' <summary>
  ''' Every report line this class adds to Variables.Rapport is read from this manager, which loads
  ''' the Rapport resource set even though the field is named after errors.
  ''' </summary>
  Private Shared rmErreur As ResourceManager = New ResourceManager("VELRELIA.Ressources.Rapport", GetType(Ressources.Ressources).Assembly)

#Region "Ajout / Suppression Presence dans les regroupements"
  '********************************************************************************************************
  '* Ajouter une presence au regroupement
  '* 22/04/05
  '********************************************************************************************************
  Public Shared Sub AjoutPresence(ByVal Adresse_Pic As Integer)
    ' Looks the reader up by its PIC address rather than its id, and counts one pass in the
    ' reader's direction.
    AjoutSuppressionPresence(-1, 1, Adresse_Pic)
  End Sub

  '********************************************************************************************************
  '* Supprimer une presence au regroupement
  '* 22/04/05
  '********************************************************************************************************
  Public Shared Sub AjoutSuppressionPresence(ByVal Lecteur_Id As Integer)
    ' Despite the header above, this passes AddDelPresence = 1, so it records a pass in the
    ' reader's direction: +1 for an entry reader and -1 for an exit reader.
    AjoutSuppressionPresence(Lecteur_Id, 1, -1)
  End Sub
  '********************************************************************************************************
  '* Supprimer une presence au regroupement
  '* 22/04/05
  '********************************************************************************************************
  Public Shared Sub AjoutSuppressionPresence(ByVal Lecteur_Id As Integer, ByVal AddDelPresence As Integer)
    ' AddDelPresence = -1 undoes an earlier pass, as DeletePassage does: an entry reader then
    ' removes one present and an exit reader adds one back.
    AjoutSuppressionPresence(Lecteur_Id, AddDelPresence, -1)
  End Sub

  '********************************************************************************************************
  '* 22/04/05
  '* _____________________________________________________________________________________________________*
  '* Paramètres ByVal:
  '*  Lecteur_Id : 
  '*  AddDelPresence : 1 Pour valider une entrée ou -1 pour valider une sortie
  '________________________________________________________________________________________________________*
  Private Shared Sub AjoutSuppressionPresence(ByVal Lecteur_Id As Integer, ByVal AddDelPresence As Integer, _
                              ByVal Adresse_Pic As Integer)
    ' A single UPDATE adds a signed delta to Regroupement_NbPresent of each grouping linked to the
    ' reader. The delta is computed in SQL from the reader's Lecteur_Type, so callers never need
    ' to know the direction themselves.
    Dim Requete As String = "UPDATE ACC_Regroupement "

    ' The scalar subquery yields one value per reader row. Lecteur_Id is preferred over
    ' Adresse_Pic, and -1 in Lecteur_Id means "look up by PIC address instead".
    Requete = Requete & " SET Regroupement_NbPresent = Regroupement_NbPresent + "
    Requete = Requete & " (SELECT "
    Requete = Requete & " CASE "
    ' Worked example: for an exit reader with AddDelPresence = 1 the delta is -1 * 1 = -1, so one
    ' present is removed. A reader of any other type gives 0, which leaves the count unchanged.
    Requete = Requete & "   WHEN Lecteur_Type = " & CInt(LecteurType.LECTEUR_ENTRANT) & " THEN " & AddDelPresence
    Requete = Requete & "   WHEN Lecteur_Type = " & CInt(LecteurType.LECTEUR_SORTANT) & " THEN -1 * " & AddDelPresence
    Requete = Requete & "	ELSE 0"
    Requete = Requete & " END As Presence"
    Requete = Requete & " FROM ACC_Lecteur"
    ' The reader chosen here must match the one chosen in the outer WHERE below; both branches
    ' test Lecteur_Id <> -1 first for that reason.
    Requete = Requete & If(Lecteur_Id <> -1, " WHERE Lecteur_Id = " & Lecteur_Id, " WHERE Lecteur_Adr_Pic = " & Adresse_Pic) & ")"

    ' Only groupings that contain the reader are touched. A reader in several groupings changes
    ' all of them by the same delta.
    Requete = Requete & " WHERE Regroupement_Id IN "
    Requete = Requete & " (SELECT ACC_RegroupementLecteur.Regroupement_Id "
    Requete = Requete & " FROM ACC_RegroupementLecteur"
    Requete = Requete & " INNER JOIN ACC_Regroupement ON ACC_RegroupementLecteur.Regroupement_Id = ACC_Regroupement.Regroupement_Id"
    If Lecteur_Id <> -1 Then
      Requete = Requete & " WHERE Lecteur_Id = " & Lecteur_Id & " )"
    ElseIf Adresse_Pic <> -1 Then
      ' With no reader id, every reader at that PIC address is matched, so all their groupings are
      ' updated.
      Requete = Requete & " WHERE Lecteur_Id IN (SELECT Lecteur_Id FROM ACC_Lecteur WHERE Lecteur_Adr_Pic = " & Adresse_Pic & "))"
    End If

    ' The result of ExecuteUpdate is not checked, so a failed count update does not stop the
    ' caller that recorded or deleted the pass.
    BDD.ExecuteUpdate(Requete)
  End Sub
#End Region


#Region "IsMustExit : teste s'il faut exclure un hote d'une zone "
  '********************************************************************************************************
  '* Teste s'il faut exclure un hote d'une zone (si refus sortie)
  '*
  '* 12/08/04
  '*   Refus de sortie = refus si entrées - sorties > 0, autorisé si < 0
  '*                   + autorise l'entrée pour rentrer dans le process de calcule de SortieRefuse
  '********************************************************************************************************
  Public Shared Function MustExit(ByVal Hote_Id As Integer, ByVal Lecteur_Id As Integer) As Boolean
    ' Nets today's accepted passes for the host: an entry adds 1 and an exit subtracts 1. A
    ' positive total means the host is still inside, and the function then returns True. For
    ' example, two entries and one exit give 1, which is True. One entry and one exit give 0,
    ' which is False.
    Dim DateDeb As Date
    Dim DS_Data As DataSet = New DataSet
    Dim Requete As String

    Dim Today As Date = Date.Now
    ' DateDeb is midnight of the current day. Together with DateDeb.AddDays(1) below it forms the
    ' half-open window [today 00:00, tomorrow 00:00).
    DateDeb = New Date(Today.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)

    ' Finds the grouping of the reader so that the pass count below can be limited to readers
    ' sharing that grouping.
    Requete = " SELECT Regroupement_Id"
    Requete = Requete & " FROM ACC_RegroupementLecteur"
    Requete = Requete & "   WHERE Lecteur_Id = " & Lecteur_Id.ToString

    If Not BDD.ExecuteSelect(Requete, "Regroupement", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    End If

    ' Cumul des passages Journaliers (entrée(1) - sortie(-1) = nombre de passage)
    Requete = " SELECT "
    ' Readers of any other type contribute 0, so they never change the net count.
    Requete = Requete & "  Sum(Case Lecteur_Type"
    Requete = Requete & "		WHEN " & CInt(LecteurType.LECTEUR_SORTANT) & " THEN -1"
    Requete = Requete & "		WHEN " & CInt(LecteurType.LECTEUR_ENTRANT) & " THEN 1"
    Requete = Requete & "		ELSE 0 "
    Requete = Requete & "	END) As NbPassages"
    Requete = Requete & " FROM ACC_Passage"
    Requete = Requete & "	LEFT JOIN ACC_Lecteur ON ACC_Passage.Lecteur_Id = ACC_Lecteur.Lecteur_Id"

    Requete = Requete & " WHERE Passage_Date_Heure >= " & ToDateBDD(DateDeb)
    Requete = Requete & "	AND Passage_Date_Heure < " & ToDateBDD(DateDeb.AddDays(1))
    ' Refused passes written by SaveAnomalie are excluded, so a rejected badge does not count as
    ' an entry.
    Requete = Requete & "	AND Passage_Refus = False "
    Requete = Requete & "	AND Hote_Id = " & Hote_Id.ToString

    ' When the reader belongs to a grouping, only the first grouping returned is used. Passes on
    ' every reader of that grouping are summed, so entering by one door and leaving by another
    ' door of the same grouping still balances.
    If DS_Data.Tables("Regroupement").Rows.Count > 0 Then
      Requete = Requete & "	AND ACC_Passage.Lecteur_Id In ("
      Requete = Requete & "	SELECT Lecteur_Id"
      Requete = Requete & "		FROM ACC_RegroupementLecteur"
      Requete = Requete & "	WHERE Regroupement_Id = " & DS_Data.Tables("Regroupement").Rows(0).Item(0)
      Requete = Requete & ")"
    Else
      ' A reader in no grouping is compared only with the other ungrouped readers, which keeps
      ' grouped zones out of its count.
      Requete = Requete & "	AND ACC_Passage.Lecteur_Id Not In ("
      Requete = Requete & "	SELECT Lecteur_Id"
      Requete = Requete & "		FROM ACC_RegroupementLecteur"
      Requete = Requete & ")"
    End If

    If Not BDD.ExecuteSelect(Requete, "Passages", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    End If

    ' The single row holds the SUM, and ToInt turns it into an integer before the > 0 test.
    Return (ToInt(DS_Data.Tables("Passages").Rows(0).Item(0)) > 0)
  End Function
#End Region

#Region "GetCompteAcces : Retourne le n° de compte 4 et le n° compte 7 par defaut selon le type d'habitant"
  Public Shared Sub GetCompteAcces(ByVal _Hote_EleCom As TypeHote, ByVal _Etab_Id As Integer, ByRef _Compte_Id4 As Integer, ByRef _Compte_Id7 As Integer)
    ' Each host type selects its own affected-account category for the establishment.
    ' GetDefaultCompte then fills both account ids through ByRef. For a type not listed here, the
    ' caller's values are left as they were.
    Select Case _Hote_EleCom
      Case TypeHote.Eleve
        Data.GetDefaultCompte(_Etab_Id, CompteAffecte.AccesEleves, _Compte_Id4, _Compte_Id7)
      Case TypeHote.Commensal
        Data.GetDefaultCompte(_Etab_Id, CompteAffecte.AccesCommensaux, _Compte_Id4, _Compte_Id7)
      Case TypeHote.Stagiaire
        Data.GetDefaultCompte(_Etab_Id, CompteAffecte.AccesStagiaires, _Compte_Id4, _Compte_Id7)
    End Select
  End Sub
#End Region

#Region "SuperposeGrilles : Retourne une grille de presence superposant plusieurs grilles"
  '*******************************************************************************************************************
  ' Retourne une grille de presence superposant plusieurs grilles
  ' PARAM
  '   GrilleLecteur : Grille du lecteur appliquée à la superposition (si vide, faire un String.Empty).
  '   Grilles       : Tableau de grilles. 1 valeur = 1 grille
  ' RETOUR
  '   Grille Resultat de la superposition
  '*******************************************************************************************************************
  Public Shared Function SuperposeGrilles(ByVal GrilleLecteur As String, ByVal Grilles() As String) As String
    ' Builds a digit string in two passes. First it ORs the host grids slot by slot, then it ANDs
    ' the result with GrilleLecteur. Each character is read as a number, so each grid is expected
    ' to hold only 0 and 1 characters.
    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    ' sOk collects the OR of the host grids, one character per slot.
    Dim sOk As String = String.Empty
    Dim Accumulation As Integer = 0

    ' Composition de la grille des hotes
    If Grilles.Length > 0 Then

      ' Analyse de chaque grille
      For j = 0 To 95
        ' Analyse de chaque élémént d'une grille
        For i = 0 To Grilles.Length - 1

          ' Slot j is read from each non-blank grid, and j runs from 0 to 95, so every non-blank
          ' grid needs at least 96 characters or Substring throws.
          If Grilles(i).Trim.Length > 0 Then
            Accumulation = Accumulation Or CLng(Grilles(i).Substring(j, 1))
            ' Once a slot is 1 the OR cannot change, so the remaining grids are skipped for that
            ' slot.
            If Accumulation = 1 Then
              Exit For
            End If
          Else
            Accumulation = 0
          End If
        Next i

        ' Accumulation is reset after each slot so that one slot's value never carries into the
        ' next.
        sOk = sOk & Accumulation.ToString
        Accumulation = 0
      Next j

    End If

    ' On applique à la grille des hotes , la grille des lecteurs
    Dim sResult As String = String.Empty
    ' The result has exactly the length of GrilleLecteur, so an empty reader grid gives an empty
    ' string, and sOk must be at least as long as the reader grid. Example: host slots 1110 with
    ' reader slots 0111 give 0110.
    For k = 0 To GrilleLecteur.Length - 1
      ' When no host grid was given, sOk is empty and every slot of the result becomes 0. No host
      ' rights means no access, whatever the reader grid allows.
      If sOk.Trim.Length > 0 Then
        Accumulation = CLng(GrilleLecteur.Substring(k, 1)) And CLng(sOk.Substring(k, 1))
      Else
        Accumulation = 0
      End If
      sResult &= Accumulation.ToString
    Next

    Return sResult

  End Function

#End Region

#Region "GetNbPassages : Retourne le nombre de passages realisé sur un pic durant la journée"
  ''' <summary>
  ''' Counts today's accepted passes, optionally only on readers at one PIC address, where -1 means
  ''' every reader. A query failure returns 0.
  ''' </summary>
  Public Shared Function GetNbPassages(ByVal _AdressePic As Integer) As Integer
    Dim DS_Data As DataSet
    Dim DateDebut As Date
    Dim DateFin As Date
    Dim Requete As String

    Dim Today As Date = Now()
    ' The window is [midnight today, midnight tomorrow), so passes exactly at the next midnight
    ' belong to the next day.
    DateDebut = New Date(Today.Year, Now.Month, Now.Day, 0, 0, 0)
    DateFin = DateDebut.AddDays(1)

    ' Counting DISTINCT serial numbers means several ACC_Passage rows that share one
    ' Passage_Num_Serie count as a single pass.
    Requete = "SELECT COUNT(DISTINCT ACC_Passage.Passage_Num_Serie) AS NbPassage "
    Requete = Requete & " FROM ACC_Passage "
    Requete = Requete & "	INNER JOIN ACC_Lecteur ON ACC_Passage.Lecteur_Id = ACC_Lecteur.Lecteur_Id"
    Requete = Requete & " WHERE ACC_Passage.Passage_Refus = False "
    Requete = Requete & "	AND ACC_Passage.Passage_Date_Heure >= " & ToDateBDD(DateDebut.ToString)
    Requete = Requete & "	AND ACC_Passage.Passage_Date_Heure < " & ToDateBDD(DateFin.ToString)

    If _AdressePic <> -1 Then
      Requete = Requete & " AND Lecteur_Adr_Pic = " & _AdressePic
    End If


    DS_Data = New DataSet
    If Not BDD.ExecuteSelect(Requete, "NbPassage", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return 0
    End If

    ' COUNT always returns exactly one row, so Rows(0) exists whenever the query succeeds.
    Return DS_Data.Tables(0).Rows(0).Item("NbPassage")

  End Function
#End Region

  '********************************************************************************************************
  '* Retourne le nombre de passages réalisés sur une période
  '* NB_PASSAGES
  '* 13/09/04 (depuis RegulHote.frm), homogénéisation des requetes de l'appli
  '********************************************************************************************************
  Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date) As Integer
    ' Counts one host's accepted passes in [_DateDebut, _DateFin) on any reader and for any host
    ' type.
    Return GetNbPassages(_Hote_Id, _DateDebut, _DateFin, -1)
  End Function

  Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Lecteur_Id As Integer) As Integer
    ' Elecom -1 disables the host-type filter and Etab 0 is never reached, because a host id is
    ' given.
    Return GetNbPassages(_Hote_Id, _DateDebut, _DateFin, _Lecteur_Id, -1, 0)
  End Function

  Public Shared Function GetNbPassages(ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Elecom As TypeHote, ByVal _Etab_Id As Integer) As Integer
    ' With no host id, the count covers every host of the given type in one establishment. Etab 0
    ' widens it to the establishments listed by Autorisation.GetListEtab.
    Return GetNbPassages(-1, _DateDebut, _DateFin, -1, _Elecom, _Etab_Id)
  End Function

  Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Lecteur_Id As Integer, ByVal _Elecom As TypeHote, ByVal _Etab_Id As Integer) As Integer
    Dim DS_Data As DataSet
    Dim Requete As String


    ' Shared worker for the overloads above. Every filter has a sentinel that turns it off: -1 for
    ' host, reader and type, and 0 for the establishment. The joined TSF_Hote row supplies the
    ' establishment and the host type.
    Requete = "SELECT COUNT(DISTINCT ACC_Passage.Passage_Num_Serie) AS NbPassage "
    Requete = Requete & "FROM ACC_Passage "
    Requete = Requete & "  INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = ACC_Passage.Hote_Id "
    Requete = Requete & "WHERE ACC_Passage.Passage_Refus =False "
    ' Only one host or establishment filter applies, in this priority: a host id wins over
    ' _Etab_Id, and the establishment list is used only when both are unset.
    If _Hote_Id <> -1 Then
      Requete = Requete & "	AND ACC_Passage.Hote_Id = " & _Hote_Id & " "
    ElseIf _Etab_Id <> 0 Then
      Requete = Requete & " AND TSF_Hote.Etab_Id = " & _Etab_Id
    Else
      Requete = Requete & " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
    End If
    ' The end date is exclusive. A range from Monday 00:00 to Tuesday 00:00 therefore counts
    ' Monday's passes only.
    Requete = Requete & "	AND ACC_Passage.Passage_Date_Heure >= " & ToDateBDD(_DateDebut.ToString) & " "
    Requete = Requete & "	AND ACC_Passage.Passage_Date_Heure < " & ToDateBDD(_DateFin.ToString) & " "
    If _Lecteur_Id <> -1 Then
      Requete = Requete & "	AND ACC_Passage.Lecteur_Id = " & _Lecteur_Id & " "
    End If
    ' _Elecom is compared with -1 so that callers can pass -1 cast to TypeHote to mean "any type".
    If _Elecom <> -1 Then
      Requete = Requete & "	AND TSF_Hote.Hote_Elecom = " & CInt(_Elecom) & " "
    End If


    DS_Data = New DataSet
    If Not BDD.ExecuteSelect(Requete, "NbPassage", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return 0
    End If

    Return DS_Data.Tables(0).Rows(0).Item("NbPassage")

  End Function

#Region "GetTarif : Retourne le prix d'un passage suivant le lecteur et l'hote passé en parametre"
  ''' <summary>
  ''' Looks up the price of a pass for a host on a reader. Only the amount leaves this overload,
  ''' through _Prix_Montant, and it stays 0 when no tariff applies or a query fails.
  ''' </summary>
  Public Shared Sub GetTarif(ByVal _Hote_Id As Integer, _
                                ByVal _Lecteur_Id As Integer, _
                                ByRef _Prix_Montant As Integer)
    Dim _Tarif_Num_Tarif As Integer
    Dim _Tarif_Lib As String = ""
    Dim DS_Data As DataSet
    Dim Requete As String

    ' The defaults are set before any query, so an early Exit Sub still leaves 0 as the price.
    _Tarif_Num_Tarif = -1
    _Tarif_Lib = ""
    _Prix_Montant = 0

    Requete = "SELECT * "
    Requete = Requete & "FROM TSC_Tarif "
    Requete = Requete & "	INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id "
    Requete = Requete & " INNER JOIN ACC_HoteLecteur ON TSC_Tarif.Tarif_Id = ACC_HoteLecteur.Tarif_Id "
    ' A tariff tied directly to the host on this reader takes precedence over any group tariff.
    Requete = Requete & "WHERE ACC_HoteLecteur.Hote_Id = " & _Hote_Id & " "
    Requete = Requete & "	AND ACC_HoteLecteur.Lecteur_Id = " & _Lecteur_Id & " "

    DS_Data = New DataSet
    If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Exit Sub
    End If

    ' Group tariffs are consulted only when no direct host tariff exists.
    If DS_Data.Tables(0).Rows.Count = 0 Then
      DS_Data = New DataSet
      Requete = "SELECT * "
      Requete = Requete & "FROM TSC_Tarif "
      Requete = Requete & "	INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id "
      Requete = Requete & " INNER JOIN ACC_GroupeLecteur ON TSC_Tarif.Tarif_Id = ACC_GroupeLecteur.Tarif_Id "
      Requete = Requete & " INNER JOIN TSF_Groupe ON ACC_GroupeLecteur.Groupe_Id = TSF_Groupe.Groupe_Id "
      Requete = Requete & " INNER JOIN TSF_GroupeHote ON TSF_Groupe.Groupe_Id = TSF_GroupeHote.Groupe_Id "
      Requete = Requete & "WHERE TSF_GroupeHote.Hote_Id = " & _Hote_Id & " "
      Requete = Requete & "	AND ACC_GroupeLecteur.Lecteur_Id = " & _Lecteur_Id & " "
      ' Sorting by ascending amount makes Rows(0) the cheapest tariff among all the groups the
      ' host belongs to. Example: groups priced 300 and 250 give 250.
      Requete = Requete & "ORDER BY TSC_Prix.Prix_Montant "

      If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Exit Sub
      End If
    End If


    ' Only the first row is used. SiDbNull turns NULL columns into a numeric or string default
    ' instead of throwing.
    If DS_Data.Tables(0).Rows.Count > 0 Then
      _Tarif_Num_Tarif = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Tarif_Num_Tarif"), RetourDbNull.NUMERIC)
      _Tarif_Lib = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Tarif_Lib"), RetourDbNull.STRING)
      _Prix_Montant = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Prix_Montant"), RetourDbNull.NUMERIC)
    End If

  End Sub

  ''' <summary>
  ''' Same lookup as the overload above, but it also returns the tariff number and label.
  ''' _Tarif_Num_Tarif stays -1 when nothing matches, which is the value SavePassage tests to skip
  ''' the journal rows.
  ''' </summary>
  Public Shared Sub GetTarif(ByVal _Hote_Id As Integer, _
                                ByVal _Lecteur_Id As Integer, _
                                ByRef _Tarif_Num_Tarif As Integer, _
                                ByRef _Tarif_Lib As String, _
                                ByRef _Prix_Montant As Integer)
    Dim DS_Data As DataSet
    Dim Requete As String

    _Tarif_Num_Tarif = -1
    _Tarif_Lib = ""
    _Prix_Montant = 0

    Requete = "SELECT * "
    Requete = Requete & "FROM TSC_Tarif "
    Requete = Requete & "	INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id "
    Requete = Requete & " INNER JOIN ACC_HoteLecteur ON TSC_Tarif.Tarif_Id = ACC_HoteLecteur.Tarif_Id "
    Requete = Requete & "WHERE ACC_HoteLecteur.Hote_Id = " & _Hote_Id & " "
    Requete = Requete & "	AND ACC_HoteLecteur.Lecteur_Id = " & _Lecteur_Id & " "

    DS_Data = New DataSet
    If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Exit Sub
    End If

    If DS_Data.Tables(0).Rows.Count = 0 Then
      DS_Data = New DataSet
      Requete = "SELECT * "
      Requete = Requete & "FROM TSC_Tarif "
      Requete = Requete & "	INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id "
      Requete = Requete & " INNER JOIN ACC_GroupeLecteur ON TSC_Tarif.Tarif_Id = ACC_GroupeLecteur.Tarif_Id "
      Requete = Requete & " INNER JOIN TSF_Groupe ON ACC_GroupeLecteur.Groupe_Id = TSF_Groupe.Groupe_Id "
      Requete = Requete & " INNER JOIN TSF_GroupeHote ON TSF_Groupe.Groupe_Id = TSF_GroupeHote.Groupe_Id "
      Requete = Requete & "WHERE TSF_GroupeHote.Hote_Id = " & _Hote_Id & " "
      Requete = Requete & "	AND ACC_GroupeLecteur.Lecteur_Id = " & _Lecteur_Id & " "
      Requete = Requete & "ORDER BY TSC_Prix.Prix_Montant "

      If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Exit Sub
      End If
    End If


    If DS_Data.Tables(0).Rows.Count > 0 Then
      _Tarif_Num_Tarif = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Tarif_Num_Tarif"), RetourDbNull.NUMERIC)
      _Tarif_Lib = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Tarif_Lib"), RetourDbNull.STRING)
      _Prix_Montant = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Prix_Montant"), RetourDbNull.NUMERIC)
    End If

  End Sub
#End Region
#Region "GetLecteurId : Retourne l'Id du lecteur suivant son adresse"
  ''' <summary>
  ''' Maps a PIC address to a reader id. It returns -1 when no reader has that address and 0 when
  ''' the query itself fails, so callers can tell these two cases apart.
  ''' </summary>
  Public Shared Function GetLecteurId(ByVal _AdressePic As Integer) As Integer
    Dim DS_Data As DataSet = New DataSet
    Dim Requete As String

    Requete = "SELECT Lecteur_Id "
    Requete = Requete & " FROM ACC_Lecteur "
    Requete = Requete & " WHERE Lecteur_Adr_Pic = " & _AdressePic


    If Not BDD.ExecuteSelect(Requete, "Lecteur", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return 0
    End If

    If DS_Data.Tables("Lecteur").Rows.Count > 0 Then
      ' If several readers share an address, the first row returned wins.
      Return DS_Data.Tables("Lecteur").Rows(0).Item("Lecteur_Id")
    End If

    Return -1
  End Function
#End Region

#Region "IsAccesPermisAcces : permet de savoir si l'hote a acces au lecteur"

  ''' <summary>
  ''' Returns a plain yes or no without writing a detailed report.
  ''' </summary>
  Public Shared Function IsAccesPermisAcces(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Lecteur_Id As Integer) As Boolean
    Return IsAccesPermisAcces(_Hote_Id, _Etab_Id, _Jour, _Lecteur_Id, False)
  End Function

  ''' <summary>
  ''' Runs the access checks in order: association, time grid, presence, opposition and quota.
  ''' Without a report the first failure returns False. With a report each failure adds to NbErreur,
  ''' the remaining checks still run, and a summary line is added at the end.
  ''' </summary>
  Public Shared Function IsAccesPermisAcces(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Lecteur_Id As Integer, ByVal _WithRapport As Boolean) As Boolean
    ' Analyse des options
    Dim bIsQuotaOK As Boolean = False
    Dim bIsPresent As Boolean = False
    Dim bIsInOpposition As Boolean = False
    ' Analyse du profil de l'hote

    Dim NbErreur As Integer
    Dim DS_Data As DataSet
    Dim Requete As String


    ' 1ére étape : verifier l'associtation du lecteur et de l'hote
    If Not IsLecteurAutorise(_Hote_Id, _Jour, _Lecteur_Id) Then
      ' Without an association, none of the later checks run, even in report mode. Control drops
      ' straight to the result with one error counted.
      If Not _WithRapport Then
        Return False
      Else
        Variables.Rapport.Add(rmErreur.GetString("LecteurAssocieHoteKo"), Color.Red)
        NbErreur += 1
      End If
    Else
      ' A pass card host bypasses the time grid, presence, opposition and quota checks entirely
      ' and is accepted unless the association already failed.
      If Data.IsCartePass(_Hote_Id) Then
        GoTo L_IsCartePass
      End If

      ' The profile flags are read once and reused for the time-grid and PMQ/PMTQ decisions below.
      ' Rows(0) is read directly, so the host is expected to have a TSF_HoteProfil row.
      Requete = "SELECT HoteProfil_Acces "
      Requete = Requete & "FROM TSF_HoteProfil "
      Requete = Requete & "WHERE Hote_Id = " & _Hote_Id & " "
      DS_Data = New DataSet
      If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        Return False ' Erreur grave
      End If

      ' The time grid is checked unless the profile sets the IGNORE_P_H bit. A NULL profile value
      ' counts as not set, so the check runs.
      If IsDBNull(DS_Data.Tables(0).Rows(0).Item("HoteProfil_Acces")) OrElse Not IsBitTrue(CInt(DS_Data.Tables(0).Rows(0).Item("HoteProfil_Acces")), HOTEPROFIL_ACCES.IGNORE_P_H) Then
        ' Grille de presence
        If Not IsInPlageHoraire(_Hote_Id, _Jour, _Lecteur_Id, _WithRapport) Then
          If Not _WithRapport Then
            Return False
          Else
            NbErreur += 1
          End If
        End If
      End If

      ' P.M.Q.    - si l'hote n'est inscrit à aucun lecteur , ne pas prendre en compte le regime 1 reste calculé
      ' P.M.T.Q.

      Dim PMQ As Boolean = If(Not IsDBNull(DS_Data.Tables(0).Rows(0).Item("HoteProfil_Acces")) AndAlso IsBitTrue(CInt(DS_Data.Tables(0).Rows(0).Item("HoteProfil_Acces")), HOTEPROFIL_ACCES.IND_PMQ), False, True)

      ' Both flags are inverted relative to the profile bits: each is True when its bit is absent
      ' or the value is NULL, and False when the bit is set. They are passed in that form to
      ' Data.IsPresent.
      Dim PMTQ As Boolean = If(Not IsDBNull(DS_Data.Tables(0).Rows(0).Item("HoteProfil_Acces")) AndAlso IsBitTrue(CInt(DS_Data.Tables(0).Rows(0).Item("HoteProfil_Acces")), HOTEPROFIL_ACCES.IND_PMTQ), False, True)

      ' The presence result is fetched before branching so that both modes share one call.
      bIsPresent = Data.IsPresent(_Hote_Id, _Etab_Id, _Jour, PMQ, PMTQ, True)
      ' 4ème étape : vérifier la présence de l'hote
      If Not _WithRapport Then
        If Not bIsPresent Then Return False
      Else
        If Not bIsPresent Then
          NbErreur += 1
        End If
      End If

      ' An opposition for this host, day and reader on the access application refuses the pass.
      bIsInOpposition = Data.IsInOpposition(_Hote_Id, _Jour, Appli.Acces, Usage.Acces, _Lecteur_Id)
      ' 5ème étape : verif de l'opposition
      If bIsInOpposition Then
        If Not _WithRapport Then
          Return False
        Else
          NbErreur += 1
        End If
      End If

      ' A quota that is exhausted for the host on this reader and day refuses the pass.
      bIsQuotaOK = Journal.IsQuotaOK(_Hote_Id, _Jour, Appli.Acces, Usage.Acces, _Lecteur_Id)
      ' 6ème étape : vérif du quota
      If Not bIsQuotaOK Then
        If Not _WithRapport Then
          Return False
        Else
          NbErreur += 1
        End If
      End If
    End If

' Also reached by falling through after every check, so in report mode NbErreur decides the
' outcome.
L_IsCartePass:

    ' 8ème étape : résultat

    If Not _WithRapport Then
      ' Without a report, reaching this point means no check returned False.
      Return True
    Else
      If NbErreur = 0 Then
        Variables.Rapport.Add(rmErreur.GetString("AccesPermisAccesOk"), Color.Green, FontStyle.Bold)
        Return True
      Else
        Variables.Rapport.Add(rmErreur.GetString("AccesPermisAccesKo"), Color.Red, FontStyle.Bold)
      End If
    End If

    ' Only reached in report mode with at least one error.
    Return False

  End Function
#End Region

#Region "IsBoutonPoussoirActif : Teste si le bouton poussoir est configuré pour ce jour"
  '********************************************************************************************************
  '* Retourne true si le bouton poussoir est actif comme :
  '* - le lecteur associé au pic est actif
  '* - le bouton poussoir est actif certains jours selon la grille passée en parametre
  '* NB_MODIF: Démocratisation d'une fonction proche de l'Elecom7
  '* 21/11/06
  '********************************************************************************************************
  Public Shared Function IsBoutonPoussoirActif(ByVal _Jour As Date, _
                                      ByVal _AdressePic As Integer) As Boolean
    ' Decides whether the push button of the reader at a PIC address is enabled at the moment
    ' _Jour. An unknown address or a failed query gives False.
    Dim row As DataRow
    Dim DS_Data As DataSet = New DataSet
    Dim bRetour As Boolean
    Dim lGrille As String = ""
    Dim Requete As String

    Requete = "SELECT * "
    Requete = Requete & "FROM ACC_Lecteur "
    Requete = Requete & "WHERE lecteur_adr_pic = " & _AdressePic & " "
    If Not BDD.ExecuteSelect(Requete, "Lecteur", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    End If

    If DS_Data.Tables("Lecteur").Rows.Count > 0 Then
      row = DS_Data.Tables("Lecteur").Rows(0)

      ' An inactive reader disables the button whatever its grids say.
      If Not row.Item("Lecteur_Actif") Then
        'Si le Lecteur n'est pas actif
        Return False
      Else
        ' Each weekday has its own grid column, and only the column of _Jour's day is consulted.
        Select Case _Jour.DayOfWeek
          Case DayOfWeek.Monday
            lGrille = row.Item("Lecteur_Pouss_Lun")
          Case DayOfWeek.Tuesday
            lGrille = row.Item("Lecteur_Pouss_Mar")
          Case DayOfWeek.Wednesday
            lGrille = row.Item("Lecteur_Pouss_Mer")
          Case DayOfWeek.Thursday
            lGrille = row.Item("Lecteur_Pouss_Jeu")
          Case DayOfWeek.Friday
            lGrille = row.Item("Lecteur_Pouss_Ven")
          Case DayOfWeek.Saturday
            lGrille = row.Item("Lecteur_Pouss_Sam")
          Case DayOfWeek.Sunday
            lGrille = row.Item("Lecteur_Pouss_Dim")
        End Select

        ' The time of day in _Jour is mapped by GetNumMinute to a slot index with a step of 15,
        ' and IsBitTrue tests that slot in the day's grid.
        Return IsBitTrue(lGrille, DateHeure.DateHeure.GetNumMinute(_Jour, 15, Date.MinValue))
      End If
    Else
      ' bRetour is never assigned, so a PIC address with no reader yields False.
      Return bRetour
    End If

  End Function
#End Region

#Region "IsControleAnnexeActif : Teste si le contrôle annexe est configuré pour ce jour"
  '********************************************************************************************************
  '* Retourne true si le contrôle annexe est actif comme :
  '* - le lecteur associé au pic est actif
  '* - le controle annexe est actif certains jours selon la grille passée en parametre
  '* NB_MODIF: Démocratisation d'une fonction proche de l'Elecom7
  '* 22/09/06
  '********************************************************************************************************
  Public Shared Function IsControleAnnexeActif(ByVal _Jour As Date, _
                                      ByVal _AdressePic As Integer) As Boolean
    ' Same rule as IsBoutonPoussoirActif, using the Timer grids, plus a holiday exclusion.
    Dim row As DataRow
    Dim DS_Data As DataSet = New DataSet
    Dim bRetour As Boolean
    Dim lGrille As String = ""
    Dim Requete As String

    Requete = "SELECT * "
    Requete = Requete & "FROM ACC_Lecteur "
    Requete = Requete & "WHERE lecteur_adr_pic = " & _AdressePic & " "
    If Not BDD.ExecuteSelect(Requete, "Lecteur", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    End If

    If DS_Data.Tables("Lecteur").Rows.Count > 0 Then
      row = DS_Data.Tables("Lecteur").Rows(0)

      If Not row.Item("Lecteur_Actif") Then
        'Si le Lecteur n'est pas actif
        Return False
      Else
        'Si le contrôle annexe ne doit pas etre postionné pendant les vacances et que l'on est en vacance
        If Not CBool(row.Item("Lecteur_Timer_IgnoreVacances")) AndAlso Data.IsJourVacances(1, _Jour) Then
          Return False
        Else

          Select Case _Jour.DayOfWeek
            Case DayOfWeek.Monday
              lGrille = row.Item("Lecteur_Timer_Lun")
            Case DayOfWeek.Tuesday
              lGrille = row.Item("Lecteur_Timer_Mar")
            Case DayOfWeek.Wednesday
              lGrille = row.Item("Lecteur_Timer_Mer")
            Case DayOfWeek.Thursday
              lGrille = row.Item("Lecteur_Timer_Jeu")
            Case DayOfWeek.Friday
              lGrille = row.Item("Lecteur_Timer_Ven")
            Case DayOfWeek.Saturday
              lGrille = row.Item("Lecteur_Timer_Sam")
            Case DayOfWeek.Sunday
              lGrille = row.Item("Lecteur_Timer_Dim")
          End Select

          ' The same 15-step slot lookup as for the push button, but applied to the Timer grid of
          ' the day.
          Return IsBitTrue(lGrille, DateHeure.DateHeure.GetNumMinute(_Jour, 15, Date.MinValue))
        End If
      End If
    Else
      ' No reader at this address means the control is inactive.
      Return bRetour
    End If

  End Function
#End Region

#Region "IsInPlageHoraire : permet de savoir si le pensionnaire est autorisé à aller à la cantine"

  '********************************************************************************************************
  '* Retourne si le pensionnaire est autorisé à aller à la cantine
  '* HOTE_DROITS
  '* 24/11/2004 (anciennement fAutoriseCantine et IsInPlageHoraire précédente)
  '********************************************************************************************************
  Public Shared Function IsInPlageHoraire(ByVal _Hote_Id As Integer, _
                                      ByVal _Jour As Date, _
                                      ByVal _Lecteur_Id As Integer) As Boolean
    Return IsInPlageHoraire(_Hote_Id, _Jour, _Lecteur_Id, False)
  End Function

  ''' <summary>
  ''' A time is allowed when the reader is active and its own day grid allows the slot, and also
  ''' when at least one host-reader association valid on _Jour allows the same slot. In report mode
  ''' the reader failures are counted and the function still goes on to the host grids.
  ''' </summary>
  Public Shared Function IsInPlageHoraire(ByVal _Hote_Id As Integer, _
                                      ByVal _Jour As Date, _
                                      ByVal _Lecteur_Id As Integer, ByVal _WithRapport As Boolean) As Boolean
    Dim row As DataRow
    Dim DS_Data As DataSet = New DataSet
    Dim bRetour As Boolean
    Dim lGrille As String = ""
    Dim NbErreur As Integer = 0
    Dim Requete As String

    Requete = "SELECT * "
    Requete = Requete & "FROM ACC_Lecteur "
    ' The query selects by reader id, unlike the push-button and timer checks, which select by PIC
    ' address.
    Requete = Requete & "WHERE Lecteur_Id = " & _Lecteur_Id & " "
    If Not BDD.ExecuteSelect(Requete, "Lecteur", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    End If

    ' If the reader row is missing, the reader checks are skipped and only the host grids decide.
    If DS_Data.Tables("Lecteur").Rows.Count > 0 Then
      row = DS_Data.Tables("Lecteur").Rows(0)
      If Not row.Item("Lecteur_Actif") Then
        'Si le Lecteur n'est pas actif
        Variables.Rapport.Add(rmErreur.GetString("LecteurActifKo"), Color.Red)
        If Not _WithRapport Then
          Return False
        Else
          NbErreur += 1
        End If
      End If


      Select Case _Jour.DayOfWeek
        Case DayOfWeek.Monday
          lGrille = row.Item("Lecteur_Grille_Lun")
        Case DayOfWeek.Tuesday
          lGrille = row.Item("Lecteur_Grille_Mar")
        Case DayOfWeek.Wednesday
          lGrille = row.Item("Lecteur_Grille_Mer")
        Case DayOfWeek.Thursday
          lGrille = row.Item("Lecteur_Grille_Jeu")
        Case DayOfWeek.Friday
          lGrille = row.Item("Lecteur_Grille_Ven")
        Case DayOfWeek.Saturday
          lGrille = row.Item("Lecteur_Grille_Sam")
        Case DayOfWeek.Sunday
          lGrille = row.Item("Lecteur_Grille_Dim")
      End Select

      ' Both the reader grid and the host grid are tested at the same slot, computed from _Jour
      ' with a step of 15.
      If Not IsBitTrue(lGrille, DateHeure.DateHeure.GetNumMinute(_Jour, 15, Date.MinValue)) Then
        Variables.Rapport.Add(rmErreur.GetString("PHLecteurKo"), Color.Red)
        If Not _WithRapport Then
          Return False
        Else
          NbErreur += 1
        End If
      End If
    End If

    ' DS_Data already holds the "Lecteur" table, so the associations go into a separate "Liste"
    ' table and the two results do not mix.
    Requete = "SELECT * "
    Requete = Requete & "FROM HoteLecteur "
    Requete = Requete & "WHERE Hote_Id = " & _Hote_Id & " "
    Requete = Requete & "	AND Lecteur_Id = " & _Lecteur_Id & " "
    ' An association is valid on _Jour when its start is NULL or not after _Jour, and its end is
    ' NULL or strictly after _Jour. NULL bounds are open-ended.
    Requete = Requete & "	AND (Debut IS Null "
    Requete = Requete & "		OR Debut <= " & ToDateBDD(_Jour) & ") "
    Requete = Requete & "	AND (Fin IS Null "
    Requete = Requete & "		OR Fin > " & ToDateBDD(_Jour) & ") "
    If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    Else
      If DS_Data.Tables("Liste").Rows.Count > 0 Then
        ' The first association whose grid allows the slot ends the search. Several associations
        ' therefore act as a union of allowed times.
        For Each row In DS_Data.Tables("Liste").Rows
          Select Case _Jour.DayOfWeek
            Case DayOfWeek.Monday
              lGrille = row.Item("Grille_Lun")
            Case DayOfWeek.Tuesday
              lGrille = row.Item("Grille_Mar")
            Case DayOfWeek.Wednesday
              lGrille = row.Item("Grille_Mer")
            Case DayOfWeek.Thursday
              lGrille = row.Item("Grille_Jeu")
            Case DayOfWeek.Friday
              lGrille = row.Item("Grille_Ven")
            Case DayOfWeek.Saturday
              lGrille = row.Item("Grille_Sam")
            Case DayOfWeek.Sunday
              lGrille = row.Item("Grille_Dim")
          End Select

          If IsBitTrue(lGrille, DateHeure.DateHeure.GetNumMinute(_Jour, 15, Date.MinValue)) Then
            If _WithRapport Then
              ' In report mode a host grid match still fails when an earlier reader check counted
              ' an error.
              bRetour = (NbErreur = 0)
            Else
              bRetour = True
            End If
            Return bRetour
          End If
        Next
        ' Reached when associations exist but none allows this slot.
        Variables.Rapport.Add(rmErreur.GetString("PHHoteKo"), Color.Red)
        Return False
      Else
        Variables.Rapport.Add(rmErreur.GetString("PHHoteKo"), Color.Red)
        Return False
      End If

    End If

  End Function

#End Region

#Region "IsLecteurAutorise : Teste si l'hote est associé au lecteur"
  '*******************************************************************************************************************
  '* retourne si l'hote est associé au lecteur
  '* HOTE_DROITS
  '* 02/11/2004
  '*******************************************************************************************************************
  Public Shared Function IsLecteurAutorise(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Lecteur_Id As Integer) As Boolean
    Dim DS_Data As DataSet = New DataSet
    Dim Requete As String

    ' Uses the same validity window as IsInPlageHoraire: an association with NULL start and end is
    ' valid on every day. Any matching row is enough.
    Requete = "SELECT * "
    Requete = Requete & "FROM HoteLecteur "
    Requete = Requete & "WHERE Hote_Id = " & _Hote_Id & " "
    Requete = Requete & "	AND Lecteur_Id = " & _Lecteur_Id & " "
    Requete = Requete & "	AND (Debut IS Null "
    Requete = Requete & "		OR Debut <= " & ToDateBDD(_Jour) & ") "
    Requete = Requete & "	AND (Fin IS Null "
    Requete = Requete & "		OR Fin > " & ToDateBDD(_Jour) & ") "
    If Not BDD.ExecuteSelect(Requete, "Liste", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    Else
      Return (DS_Data.Tables(0).Rows.Count > 0)
    End If
  End Function
#End Region

#Region "IsLecteurLibre : Teste si le lecteur est libre d'accès"
  '*******************************************************************************************************************
  '* retourne si le lecteur est libre d'accès
  '* HOTE_DROITS
  '* 27/10/2006
  '*******************************************************************************************************************
  Public Shared Function IsLecteurLibre(ByVal _AdressePic As Integer) As Boolean
    ' Reports whether the reader at this PIC address is flagged as free access. An unknown address
    ' or a failed query gives False.
    Dim DS_Data As DataSet = New DataSet
    Dim Requete As String
    Dim bRetour As Boolean

    Requete = "SELECT * "
    Requete = Requete & "FROM ACC_Lecteur "
    Requete = Requete & "WHERE lecteur_adr_pic = " & _AdressePic & " "
    If Not BDD.ExecuteSelect(Requete, "Lecteur", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    End If

    If DS_Data.Tables("Lecteur").Rows.Count > 0 Then
      'Retourne l'état de la variable BOOLEAN Lecteur_Libre (OUI = True)
      Return CBool(DS_Data.Tables("Lecteur").Rows(0).Item("Lecteur_Libre"))
    Else
      Return bRetour
    End If

  End Function
#End Region

#Region "IsCartePasse : Indique si l'habitant appartient à la catégorie Carte Pass"
  ''' <summary>
  ''' Tests only the CARTE_PASS bit of the profile value. The other bits have no effect on the
  ''' result.
  ''' </summary>
  Public Shared Function IsCartePasse(ByVal _HoteProfil_Acces As Integer) As Boolean
    Return IsBitTrue(_HoteProfil_Acces, HOTEPROFIL_ACCES.CARTE_PASS)
  End Function
#End Region

#Region "GetRegroupementName : Retourne le libéllé du regroupement d'un lecteur"
  ''' <summary>
  ''' Returns the label of the first grouping that contains the reader, or an empty string when the
  ''' reader belongs to no grouping.
  ''' </summary>
  Public Shared Function GetRegroupementName(ByVal Lecteur_Id As Integer) As String
    Dim DS_Data As DataSet = New DataSet
    Dim Requete As String

    Requete = " SELECT Regroupement_Lib "
    Requete = Requete & " FROM ACC_RegroupementLecteur"
    Requete = Requete & " INNER JOIN ACC_Regroupement ON ACC_RegroupementLecteur.Regroupement_Id = ACC_Regroupement.Regroupement_Id"
    Requete = Requete & "   WHERE Lecteur_Id = " & Lecteur_Id

    If Not BDD.ExecuteSelect(Requete, "Regroupement", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return CStr(False)
    Else
      If DS_Data.Tables(0).Rows.Count > 0 Then
        Return DS_Data.Tables(0).Rows(0).Item("Regroupement_Lib")
      Else
        Return ""
      End If
    End If
  End Function
#End Region

#Region "IsPresentMaxAtteint : Teste si le regroupement contenant le lecteur Id est complet"
  ''' <summary>
  ''' A grouping is full when Regruppement_NbPresent &gt;= Regroupement_PresentMax. Only the first
  ''' full grouping's action and PIC address (0 when it has none) are returned. Both are left
  ''' unchanged when none is full.
  ''' </summary>
  Public Shared Function IsPresentMaxAtteint(ByVal Lecteur_Id As Integer, ByRef Action_OnPresentMax As ActionPresentMax, ByRef AdrPic_OnPresentMax As Integer) As Boolean
    Dim DS_Data As DataSet = New DataSet
    Dim Requete As String

    Requete = " SELECT Lecteur_Id , ACC_RegroupementLecteur.Regroupement_Id, Regroupement_PresentMax, Regroupement_NbPresent, Regroupement_ActionPresentMax, Regroupement_Adr_Pic"
    Requete = Requete & " FROM ACC_RegroupementLecteur"
    Requete = Requete & " INNER JOIN ACC_Regroupement ON ACC_RegroupementLecteur.Regroupement_Id = ACC_Regroupement.Regroupement_Id"
    Requete = Requete & "   WHERE Lecteur_Id = " & Lecteur_Id
    ' Fullness is tested in SQL, so only full groupings come back and the Rows.Count test below is
    ' the full or not full verdict.
    Requete = Requete & " AND Regroupement_NbPresent >= Regroupement_PresentMax"
    If Not BDD.ExecuteSelect(Requete, "Regroupement", DS_Data) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      Return False
    Else
      If DS_Data.Tables(0).Rows.Count > 0 Then
        ' On a query failure the ByRef outputs are also left unchanged and False is returned.
        ' Callers cannot tell that case apart from "not full".
        Action_OnPresentMax = DS_Data.Tables(0).Rows(0).Item("Regroupement_ActionPresentMax")
        AdrPic_OnPresentMax = SiDbNull(DS_Data.Tables(0).Rows(0).Item("Regroupement_Adr_Pic"), RetourDbNull.Zero)
        Return True
      Else
        Return False
      End If
    End If
  End Function
#End Region

#Region "GetListeLecteur : Constitue une liste de lecteur à partir d'un tableau de lecteurs"
  Private Function GetListeLecteur(ByVal rows() As DataRow) As String
    Dim i As Integer
    Dim sRetour As String = ""

    For i = 0 To rows.Length - 1
      If sRetour <> "" Then sRetour = sRetour & ","
      sRetour = sRetour & rows(i).Item("Lecteur_Id")
    Next

    Return sRetour

  End Function
#End Region


#Region "Suppression de passages"
  '*******************************************************************************************************************
  ' Suppression d'un passage en entree
  ' PARAM
  '   NumSerie        : Numéro de serie du passage à supprimer
  '   Hote_Id         : ID de l'hote
  '   Lecteur_Id      : ID du lecteur qui a servie de collecteur
  '   Date_Passage    : Date du passage
  '*******************************************************************************************************************
  Public Shared Function DeletePassage(ByVal _NumSerie As String, ByVal _Hote_Id As Integer, ByVal _Lecteur_Id As Integer, ByVal _Date_Passage As Date, ByVal _Etab_Id As Integer) As Boolean
    If Journal.IsModifiable(_Date_Passage, _Etab_Id) Then
      Dim requete As String = ""

      'Mise à jour du nombre de Présent au regroupement
      AjoutSuppressionPresence(_Lecteur_Id, -1)

      requete = "DELETE "
      requete = requete & " FROM TSC_Journal "
      ' Every journal row with this serial number and host is removed, which covers both rows
      ' SavePassage writes under one serial number.
      requete = requete & " WHERE Journal_Num_Serie = " & ToTxtBDD(_NumSerie)
      requete = requete & " AND Hote_Id = " & _Hote_Id
      If Not BDD.ExecuteDelete(requete, False) Then
        GoTo PassageKo
      End If

      requete = "DELETE "
      requete = requete & " FROM ACC_Passage "
      ' The ACC_Passage row is matched the same way, by serial number and host, not by date or
      ' reader.
      requete = requete & " WHERE Passage_Num_Serie = " & ToTxtBDD(_NumSerie)
      requete = requete & " AND Hote_Id = " & _Hote_Id
      If Not BDD.ExecuteDelete(requete, False) Then
        GoTo PassageKo
      End If
      ' Records an event on the host's record with the date of the deleted pass, then adds a
      ' success line to the report.
      Evenement.SetEvenFiche(_Hote_Id, Acte.Acces, "Suppression d'un passage du " & _Date_Passage.ToShortDateString)
      Variables.Rapport.Add(rmErreur.GetString("SupprPassageAccesOk") & " (" & _Date_Passage.ToString & ")")
      Return True
    Else
' Both the not-modifiable case and each failed delete end here, adding a red report line that
' carries the pass date.
PassageKo:
      Variables.Rapport.Add(rmErreur.GetString("SupprPassageAccesKo") & " (" & _Date_Passage.ToString & ")", Color.Red)
      Return False
    End If
  End Function
#End Region

#Region "Ajout / Suppression de passages"

  '*******************************************************************************************************************
  '* Insertion d'un passage
  '* 16/01/2004
  '* 25/05/2004 : INSERT transformée
  '* NB_MODIF: Modification de la requete car plus de Cpt_Id3 (anciennement fonctionne)
  '* 07/07/04
  '* NB_MODIF: ajout du Regime_Id dans TSC_Journal
  '* 04/08/04
  '* NB_MODIF: ajout défenssive sur le prix du tarif pour ne l'insérer que si il a une valeur
  '* 16/08/04
  '* NB_MODIF: Changement de format de Date pour l'Insert dans Journal pour la date action
  '* 24/08/04
  '*   Le passage en tarif modifié génère l'insertion en SOLDE_AVANT
  '* 18/06/2006
  '*   ajout des variables Anomalie et Detail
  '* 27/07/2006
  '*   ajout de la variables Local
  '*******************************************************************************************************************
  Public Shared Function SavePassage(ByVal _Hote_Id As Integer, _
                                          ByVal _Acte As Acte, _
                                          ByVal _Usage As Usage, _
                                          ByVal _Prix_Montant As Integer, _
                                          ByVal _Date_Passage As Date, _
                                          ByVal _Hote_Mode As Mode, _
                                          ByVal _Regime_Id As Integer, _
                                          ByVal _Lecteur_Id As Integer, _
                                          ByVal _Passage_Remote As Boolean, _
                                          ByVal _Compte_Id4 As Integer, _
                                          ByVal _Compte_Id7 As Integer, _
                                          ByVal _Solde As Integer, _
                                          ByVal _Tarif_Num_Tarif As String, _
                                          ByVal _Tarif_Lib As String, _
                                          ByVal _Anomalie As Long, _
                                          ByVal _Detail As String, _
                                          ByVal _Local As Boolean, _
                                          ByVal _NumSerie As String) As Boolean
    ' Convenience overload that uses the shared BDD connection and shows message boxes on failure.
    Return SavePassage(BDD, True, _Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Lecteur_Id, _Passage_Remote, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie)
  End Function

  '*******************************************************************************************************************
  '* Insertion d'un passage
  '* 16/01/2004
  '* 25/05/2004 : INSERT transformée
  '* NB_MODIF: Modification de la requete car plus de Cpt_Id3 (anciennement fonctionne)
  '* 07/07/04
  '* NB_MODIF: ajout du Regime_Id dans TSC_Journal
  '* 04/08/04
  '* NB_MODIF: ajout défenssive sur le prix du tarif pour ne l'insérer que si il a une valeur
  '* 16/08/04
  '* NB_MODIF: Changement de format de Date pour l'Insert dans Journal pour la date action
  '* 24/08/04
  '*   Le passage en tarif modifié génère l'insertion en SOLDE_AVANT
  '*******************************************************************************************************************
  Public Shared Function SavePassage(ByVal _BDD As BddNpgsql, _
                                          ByVal _MessageErreur As Boolean, _
                                          ByVal _Hote_Id As Integer, _
                                          ByVal _Acte As Acte, _
                                          ByVal _Usage As Usage, _
                                          ByVal _Prix_Montant As Integer, _
                                          ByVal _Date_Passage As Date, _
                                          ByVal _Hote_Mode As Mode, _
                                          ByVal _Regime_Id As Integer, _
                                          ByVal _Lecteur_Id As Integer, _
                                          ByVal _Passage_Remote As Boolean, _
                                          ByVal _Compte_Id4 As Integer, _
                                          ByVal _Compte_Id7 As Integer, _
                                          ByVal _Solde As Integer, _
                                          ByVal _Tarif_Num_Tarif As String, _
                                          ByVal _Tarif_Lib As String, _
                                          ByVal _Anomalie As Long, _
                                          ByVal _Detail As String, _
                                          ByVal _Local As Boolean, _
                                          ByVal _NumSerie As String) As Boolean
    ' Records an accepted pass. When a tariff applies, it first writes two journal rows under one
    ' piece number: a row on account 7 carrying the amount in Journal_Mnt_Credit, and a row on
    ' account 4 carrying the balance before the pass in Journal_Solde_Avant and the amount in
    ' Journal_Mnt_Debit. Then it inserts the ACC_Passage row and updates the grouping counts.
    Dim DS_Data As DataSet
    Dim requete As String
    Dim numPiece As Integer

    ' -1 is the tariff number GetTarif leaves when no tariff applies. In that case no journal rows
    ' are written and only the pass itself is recorded.
    If _Tarif_Num_Tarif <> -1 Then
      DS_Data = New DataSet
      If Not _BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", DS_Data, False) Then
        If _MessageErreur Then
          MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End If
        Return False
      End If
      ' Both journal rows reuse this number, which links the credit row to the matching debit row.
      numPiece = DS_Data.Tables(0).Rows(0).Item(0)

      requete = "INSERT INTO TSC_Journal "
      requete = requete & "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, " & _
                          "Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, " & _
                          "Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, " & _
                          "Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, " & _
                          "Journal_Date_Heure_Action, Compte_Id, Aide_Id, " & _
                          "Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
      requete = requete & "VALUES ("
      requete = requete & "NextId('TSC_Journal'), "
      requete = requete & _Hote_Id & ", "
      requete = requete & ToTxtBDD(Variables.User_Nom) & ", "
      requete = requete & numPiece & ", "
      requete = requete & ToTxtBDD(_Tarif_Num_Tarif) & ", "
      requete = requete & ToTxtBDD(_Tarif_Lib) & ", "
      requete = requete & CInt(_Usage) & ", "
      requete = requete & _Prix_Montant & ", "
      requete = requete & "Null, "
      requete = requete & "Null, "
      requete = requete & CInt(_Hote_Mode) & ", "
      ' An anomaly code of 0 is stored as NULL so that rows without an anomaly stay empty in that
      ' column.
      If _Anomalie = 0 Then
        requete = requete & "Null, "
      Else
        requete = requete & _Anomalie & ", "
      End If
      requete = requete & CInt(_Acte) & ", "
      requete = requete & ToTxtBDD(_Detail) & ", "
      requete = requete & "Null, "
      ' Journal_Date_Heure records when the row was written, while Journal_Date_Heure_Action
      ' records when the pass happened.
      requete = requete & ToDateBDD(Now.ToString) & ", "
      requete = requete & ToDateBDD(_Date_Passage.ToString) & ", "
      requete = requete & _Compte_Id7 & ", "
      requete = requete & "Null, "
      ' A regime id of 0 means none and is stored as NULL.
      If _Regime_Id = 0 Then
        requete = requete & "Null, "
      Else
        requete = requete & _Regime_Id & ", "
      End If
      requete = requete & _Local & ", "
      requete = requete & ToTxtBDD(_NumSerie) & ", "
      requete = requete & "True "
      requete = requete & ")"
      If Not _BDD.ExecuteInsert(requete, False) Then
        If _MessageErreur Then
          MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End If
        ' Amounts are stored as integers and shown divided by 100 in the report. Example: 250 is
        ' displayed as 2.5.
        Variables.Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt7Ko") & " (" & (_Prix_Montant / 100) & ")", Color.Red)
        Return False
      Else
        Variables.Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt7Ok") & " (" & (_Prix_Montant / 100) & ")")
      End If


      requete = "INSERT INTO TSC_Journal "
      requete = requete & "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, " & _
                        "Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, " & _
                        "Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, " & _
                        "Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, " & _
                        "Journal_Date_Heure_Action, Compte_Id, Aide_Id, " & _
                        "Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
      requete = requete & "VALUES ("
      requete = requete & "NextId('TSC_Journal'), "
      requete = requete & _Hote_Id & ", "
      requete = requete & ToTxtBDD(Variables.User_Nom) & ", "
      requete = requete & numPiece & ", "
      requete = requete & ToTxtBDD(_Tarif_Num_Tarif) & ", "
      requete = requete & ToTxtBDD(_Tarif_Lib) & ", "
      requete = requete & CInt(_Usage) & ", "
      requete = requete & "Null, "
      requete = requete & "Null, "
      requete = requete & _Solde & ", "
      requete = requete & CInt(_Hote_Mode) & ", "
      If _Anomalie = 0 Then
        requete = requete & "Null, "
      Else
        requete = requete & _Anomalie & ", "
      End If
      requete = requete & CInt(_Acte) & ", "
      requete = requete & ToTxtBDD(_Detail) & ", "
      requete = requete & _Prix_Montant & ", "
      requete = requete & ToDateBDD(Now.ToString) & ", "
      requete = requete & ToDateBDD(_Date_Passage.ToString) & ", "
      requete = requete & _Compte_Id4 & ", "
      requete = requete & "Null, "
      If _Regime_Id = 0 Then
        requete = requete & "Null, "
      Else
        requete = requete & _Regime_Id & ", "
      End If
      requete = requete & _Local & ", "
      requete = requete & ToTxtBDD(_NumSerie) & ", "
      requete = requete & "True "
      requete = requete & ")"
      If Not _BDD.ExecuteInsert(requete, False) Then
        If _MessageErreur Then
          MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End If
        Variables.Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt4Ko") & " (" & (_Prix_Montant / 100) & ")", Color.Red)
        Return False
      Else
        ' The report shows the balance before the pass and the amount charged, both divided by
        ' 100. Example: (1000 - 250) is shown as (10 - 2.5).
        Variables.Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt4Ok") & " (" & (_Solde / 100) & " - " & (_Prix_Montant / 100) & ")")
      End If
    End If

    requete = "INSERT INTO ACC_Passage "
    requete = requete & "	(Passage_Id, Hote_Id, Lecteur_Id, Passage_Remote, Passage_Refus, Passage_Date_Heure, Passage_Local, Passage_Num_Serie) "
    requete = requete & "VALUES ("
    requete = requete & "NextId('ACC_Passage'), "
    requete = requete & _Hote_Id & ", "
    requete = requete & _Lecteur_Id & ", "
    ' Passage_Refus is written as False, so this pass counts in GetNbPassages and MustExit.
    requete = requete & _Passage_Remote & ", "
    requete = requete & "False, "
    requete = requete & ToDateBDD(_Date_Passage) & ", "
    requete = requete & _Local & ", "
    requete = requete & ToTxtBDD(_NumSerie) & " "
    requete = requete & ")"
    If Not _BDD.ExecuteInsert(requete, False) Then
      If _MessageErreur Then
        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      End If
      Variables.Rapport.Add(rmErreur.GetString("InsertPassageAccesKo"), Color.Red)
      Return False
    End If

    'Mise à jour du nombre de Présent au regroupement
    AjoutSuppressionPresence(_Lecteur_Id, 1)
    Variables.Rapport.Add(rmErreur.GetString("InsertPassageAccesOk"))
    Return True

  End Function

  Public Shared Function SaveAnomalie(ByVal _Hote_Id As Integer, _
                                            ByVal _Lecteur_Id As Integer, _
                                            ByVal _Anomalie As Long, _
                                            ByVal _Local As Boolean, _
                                            ByVal _NumSerie As String) As Boolean
    ' Convenience overload that uses the shared BDD connection and shows message boxes on failure.
    Return SaveAnomalie(BDD, True, _Hote_Id, _Lecteur_Id, _Anomalie, _Local, _NumSerie)
  End Function


  Public Shared Function SaveAnomalie(ByVal _BDD As BddNpgsql, _
                                            ByVal _MessageErreur As Boolean, _
                                            ByVal _Hote_Id As Integer, _
                                            ByVal _Lecteur_Id As Integer, _
                                            ByVal _Anomalie As Long, _
                                            ByVal _Local As Boolean, _
                                            ByVal _NumSerie As String) As Boolean
    ' Records a refused pass inside its own open, begin-transaction, commit and close sequence on
    ' _BDD. The row is dated Now, and no journal row or presence count is touched.
    Dim requete As String

    If Not _BDD.Open() Then
      If _MessageErreur Then
        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      End If
      Return False
    End If

    If Not _BDD.BeginTransaction(False) Then
      If _MessageErreur Then
        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      End If
      _BDD.Close()
      Return False
    End If


    requete = "INSERT INTO ACC_Passage "
    requete = requete & "	(Passage_Id, Hote_Id, Lecteur_Id, Passage_Remote, Passage_Refus, Passage_Date_Heure, Passage_Local, Passage_Num_Serie) "
    requete = requete & "VALUES ("
    requete = requete & "NextId('ACC_Passage'), "
    requete = requete & _Hote_Id & ", "
    requete = requete & _Lecteur_Id & ", "
    requete = requete & "False, "
    ' Passage_Refus = True is what keeps this row out of every pass count and presence calculation
    ' in this class.
    requete = requete & "True, "
    requete = requete & ToDateBDD(Now) & ", "
    requete = requete & _Local & ", "
    requete = requete & ToTxtBDD(_NumSerie) & " "
    requete = requete & ")"
    If Not _BDD.ExecuteInsert(requete, False) Then
      If _MessageErreur Then
        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      End If
      _BDD.Close()
      Return False
    End If

    ' The commit must succeed before the connection is closed. A commit failure returns False
    ' without closing the connection.
    If Not _BDD.CommitTransaction(False) Then
      If _MessageErreur Then
        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      End If
      Return False
    End If

    If Not _BDD.Close Then
      If _MessageErreur Then
        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
      End If
      Return False
    End If

    Return True

  End Function
#End Region

End Class
