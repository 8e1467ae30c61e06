' Shared database routines of the partial class DRC, all built as SQL text and run through BDD.
' They cover: moving an amount between two accounts as journal entries tied to a creance; writing
' the ceilings of a barème for a period; reading and rewriting a creance's household information
' and then recomputing its variable aids; totalling forfait amounts; and creating forfait and
' sub-creance rows. Failures are reported in three ways depending on the method: a message box
' with a -1 or False result, GererRetourErreur, or a thrown exception.
' PropagerInfosFoyerVersCreance fixes the order for household updates: check that the period is
' not closed, block the creance, update it, then unblock it.
Imports System.Data
imports VELRELIA.Conversion
imports VELRELIA.Data.Access

Partial Public Class DRC

    ''' <summary>
    ''' Writes one piece of journal entries that moves Montant from CompteDebit to CompteCredit,
    ''' linking each entry to Creance_Id through InsertJournalCreance. Without UseVirementInterne it
    ''' writes 2 entries: a debit on CompteDebit and a credit on CompteCredit. With it, a credit and
    ''' then a debit on account 0 are written between those two, making 4 entries. It returns False
    ''' at the first insert that reports an id below 1, so later entries are not written.
    ''' Journal_Piece is ByRef, so a number fetched here goes back to the caller.
    ''' </summary>
    Public Shared Function TransfertEntreComptesDRC(ByRef Journal_Piece As Integer, ByVal Creance_Id As Integer, ByVal Hote_Id As Integer, ByVal Hote_Mode As Integer, ByVal CompteDebit As Integer, ByVal Montant As Integer, ByVal CompteCredit As Integer, ByVal Acte As Acte, ByVal UseVirementInterne As Boolean, Optional ByVal SourceDebit As Integer = 0, Optional ByVal SourceCredit As Integer = 0, Optional ByVal TypeAvanceDebit As Integer = 0, Optional ByVal TypeAvanceCredit As Integer = 0) As Boolean
        Dim Journal_Date As Date
        Dim ds_Result As DataSet
        Dim ds_PiecePrecedente_Result As DataSet
        Dim iJournal_Eche_Id As Integer
        Dim bReturn As Boolean = False

        ' A zero amount succeeds without writing anything; a negative amount is refused with a
        ' message.
        If Montant = 0 Then
            Return True
        ElseIf Montant < 0 Then
            msgBox.Show("Erreur de montant négatif dans le transfert entre comptes DRC", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ds_PiecePrecedente_Result = New DataSet
        ds_Result = New DataSet
        iJournal_Eche_Id = 0

        'Si paramètre Journal_Piece vaut 0 alors recuperation du nouveau numéro de piece
        If Journal_Piece = 0 Then

            'Construction de la requete produisant le recordset 
            If (BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", ds_PiecePrecedente_Result, False) = False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' The first column of the first row is the new piece number; assigning it to the ByRef
            ' parameter hands it back so the caller can add more entries to the same piece.
            Journal_Piece = CType(ds_PiecePrecedente_Result.Tables(0).Rows(0).Item(0), Integer)
        End If

        'Debit compte source
        Journal_Date = Now

        ' Journal_Date is taken once above, so every entry of this piece carries the same date and
        ' piece number.
        iJournal_Eche_Id = Journal.InsertDebitJournal(Hote_Id, Journal_Piece, Montant, Hote_Mode, Acte, "", Journal_Date, CompteDebit, 31683)
        If iJournal_Eche_Id < 1 Then
            Return False
        End If
        ' The source debit entry is linked with SourceDebit and TypeAvanceDebit, which both
        ' default to 0.
        If InsertJournalCreance(iJournal_Eche_Id, Creance_Id, SourceDebit, TypeAvanceDebit) < 1 Then
            Return False
        End If

        'Faire transiter par compte comptable ?
        If UseVirementInterne Then

            'Credit compte comptable
            iJournal_Eche_Id = Journal.InsertCreditJournal(Hote_Id, Journal_Piece, Montant, Hote_Mode, Acte, "", Journal_Date, 0, 31683)
            ' The intermediate entries use account 0 and are linked with source 0 and type 0.
            If (iJournal_Eche_Id < 1) Then
                Return False
            End If
            If InsertJournalCreance(iJournal_Eche_Id, Creance_Id, 0, 0) < 1 Then
                Return False
            End If

            'Debit compte comptable
            iJournal_Eche_Id = Journal.InsertDebitJournal(Hote_Id, Journal_Piece, Montant, Hote_Mode, Acte, "", Journal_Date, 0, 31683)
            If (iJournal_Eche_Id < 1) Then
                Return False
            End If
            If InsertJournalCreance(iJournal_Eche_Id, Creance_Id, 0, 0) < 1 Then
                Return False
            End If

        End If

        'Credit compte dest
        iJournal_Eche_Id = Journal.InsertCreditJournal(Hote_Id, Journal_Piece, Montant, Hote_Mode, Acte, "", Journal_Date, CompteCredit, 31683)
        If iJournal_Eche_Id < 1 Then
            Return False
        End If
        ' The destination credit is linked with SourceCredit and TypeAvanceCredit. For Montant 500
        ' without the internal transfer, the piece holds a debit of 500 and a credit of 500.
        If InsertJournalCreance(iJournal_Eche_Id, Creance_Id, SourceCredit, TypeAvanceCredit) < 1 Then
            Return False
        End If

        bReturn = True

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts one DRC_BaremePeriode row keyed by Bareme_Id and Periode_Id. The values are
    ''' concatenated in the same order as the column list, so the two lists must change together.
    ''' </summary>
    Public Shared Function InsererBaremePeriode(ByVal Bareme_Id As Integer, ByVal Periode_Id As Integer, ByVal Plafond1Enfant As Integer, ByVal Plafond2Enfants As Integer, ByVal Plafond3Enfants As Integer, ByVal Plafond4Enfants As Integer, ByVal Plafond5Enfants As Integer, ByVal PlafondEnfantSupplementaire As Integer, Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean
        Dim sSql As String = ""

        sSql &= " INSERT INTO DRC_BaremePeriode ("
        sSql &= "  Bareme_Id, "
        sSql &= "  Periode_Id, "
        sSql &= "  Bareme_Plafond_1_Enfant, "
        sSql &= "  Bareme_Plafond_2_Enfants, "
        sSql &= "  Bareme_Plafond_3_Enfants, "
        sSql &= "  Bareme_Plafond_4_Enfants, "
        sSql &= "  Bareme_Plafond_5_Enfants, "
        sSql &= "  Bareme_Plafond_Enfant_Supplementaire "
        sSql &= " ) VALUES ("
        sSql &= Bareme_Id & ", "
        sSql &= Periode_Id & ", "
        sSql &= Plafond1Enfant & ","
        sSql &= Plafond2Enfants & ","
        sSql &= Plafond3Enfants & ","
        sSql &= Plafond4Enfants & ","
        sSql &= Plafond5Enfants & ","
        sSql &= PlafondEnfantSupplementaire & ")"

        ' OrElse short-circuits, so GererRetourErreur runs only when the insert fails. Its result,
        ' with False as the fallback value, is cast to Boolean.
        Return BDD.ExecuteInsert(sSql, False) OrElse CType(GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox), Boolean)
    End Function

    ''' <summary>
    ''' Rewrites the six ceilings of an existing barème-period row. The two keys are used only to
    ''' find the row and are never changed.
    ''' </summary>
    Public Shared Function ModifierBaremePeriode(ByVal Bareme_Id As Integer, ByVal Periode_Id As Integer, ByVal Plafond1Enfant As Integer, ByVal Plafond2Enfants As Integer, ByVal Plafond3Enfants As Integer, ByVal Plafond4Enfants As Integer, ByVal Plafond5Enfants As Integer, ByVal PlafondEnfantSupplementaire As Integer, Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean
        Dim sSql As String

        sSql = " UPDATE DRC_BaremePeriode SET "
        sSql &= "   Bareme_Plafond_1_Enfant = " & Plafond1Enfant
        sSql &= " , Bareme_Plafond_2_Enfants = " & Plafond2Enfants
        sSql &= " , Bareme_Plafond_3_Enfants = " & Plafond3Enfants
        sSql &= " , Bareme_Plafond_4_Enfants = " & Plafond4Enfants
        sSql &= " , Bareme_Plafond_5_Enfants = " & Plafond5Enfants
        sSql &= " , Bareme_Plafond_Enfant_Supplementaire = " & PlafondEnfantSupplementaire
        ' Both conditions are needed, so that only the single Bareme_Id and Periode_Id pair is
        ' updated.
        sSql &= " WHERE Periode_Id = " & Periode_Id
        sSql &= "   AND Bareme_Id = " & Bareme_Id

        Return BDD.ExecuteUpdate(sSql, False) OrElse CType(GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox), Boolean)
    End Function

    ''' <summary>
    ''' Reads the household fields of one creance into a Bareme.InfosFoyer and throws if the query
    ''' fails. Missing values are mapped to sentinels: -1 for numbers, "" for text and False for the
    ''' flag.
    ''' </summary>
    Public Shared Function GetInfosFoyerCreance(ByVal iCreanceId As Integer) As Bareme.InfosFoyer
        Dim sSql As String
        Dim dsRes As DataSet
        Dim m_ret As Bareme.InfosFoyer

        m_ret = New Bareme.InfosFoyer

        dsRes = New DataSet

        sSql = "  SELECT Creance_Revenu_Fiscal, Creance_Nb_Enfants_Charge, Creance_Infos_Foyer_Forcees, Creance_TypeJustQf, Creance_Nom_Utilisateur, Creance_Prenom_Utilisateur, Creance_Statut, Bareme_Id "
        sSql &= " FROM DRC_Creance "
        sSql &= " WHERE Creance_Id = " & iCreanceId

        If Not BDD.ExecuteSelect(sSql, "InfosFoyerCreance", dsRes) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' The defaults are set after the query and stay in place when no row matches or a column
        ' is Null. An unknown creance id therefore returns all sentinels.
        m_ret.iRevenuFiscal = -1
        m_ret.iNbEnfantsCharge = -1
        m_ret.bInfosFoyerForcees = False
        m_ret.sTypeJustQf = ""
        m_ret.sNomUtilisateur = ""
        m_ret.sPrenomUtilisateur = ""
        m_ret.sStatut = ""
        m_ret.iBaremeId = -1

        ' Only the first row is read.
        If dsRes.Tables("InfosFoyerCreance").Rows.Count > 0 Then
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Revenu_Fiscal")) Then
                m_ret.iRevenuFiscal = CInt(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Revenu_Fiscal"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Nb_Enfants_Charge")) Then
                m_ret.iNbEnfantsCharge = CInt(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Nb_Enfants_Charge"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Infos_Foyer_Forcees")) Then
                m_ret.bInfosFoyerForcees = CBool(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Infos_Foyer_Forcees"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_TypeJustQf")) Then
                m_ret.sTypeJustQf = CStr(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_TypeJustQf"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Nom_Utilisateur")) Then
                m_ret.sNomUtilisateur = CStr(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Nom_Utilisateur"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Prenom_Utilisateur")) Then
                m_ret.sPrenomUtilisateur = CStr(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Prenom_Utilisateur"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Statut")) Then
                m_ret.sStatut = CStr(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Creance_Statut"))
            End If
            If Not IsDBNull(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Bareme_Id")) Then
                m_ret.iBaremeId = CInt(dsRes.Tables("InfosFoyerCreance").Rows(0).Item("Bareme_Id"))
            End If
        End If

        Return m_ret
    End Function

    ''' <summary>
    ''' Records a change event and then rewrites the household fields of CreanceDest.
    ''' GetMessageModifInfosFoyer compares the values stored before the change with the new ones.
    ''' Every database failure throws, so a normal return is always True.
    ''' </summary>
    Public Shared Function ModifierInfosFoyerCreanceEtCorrigerAidesVariables(ByVal CreanceDest As Integer, ByVal newInfosFoyer As Bareme.InfosFoyer, ByVal bDRCMultiple As Boolean) As Boolean
        Dim drDest As System.Data.DataRow
        Dim sSql As String
        Dim sMessage As String
        Dim oldInfosFoyer As Bareme.InfosFoyer

        drDest = GetCreanceDataRow(CreanceDest)

        ' This read must stay before the UPDATE below; otherwise the message would compare the new
        ' values with themselves.
        oldInfosFoyer = GetInfosFoyerCreance(CreanceDest)

        sMessage = Bareme.GetMessageModifInfosFoyer(oldInfosFoyer, newInfosFoyer, bDRCMultiple)

        ' A non-zero length counts as True. An empty message means no event is recorded on the
        ' host's file for the period.
        If sMessage.Length Then
            If Not Evenement.SetEvenFicheDRC(CLng(drDest.Item("Hote_Id")), sMessage, CInt(drDest.Item("Periode_Id"))) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
        End If

        sSql = "  UPDATE DRC_Creance "
        sSql &= " SET "
        ' The -1 sentinel from GetInfosFoyerCreance becomes SQL Null, so a value that was Null
        ' when read is written back as Null. For example, 15000 is written as "= 15000".
        sSql &= "   Creance_Revenu_Fiscal = " & IIf(newInfosFoyer.iRevenuFiscal = -1, "Null", newInfosFoyer.iRevenuFiscal)
        sSql &= " , Creance_Nb_Enfants_Charge = " & IIf(newInfosFoyer.iNbEnfantsCharge = -1, "Null", newInfosFoyer.iNbEnfantsCharge)
        ' The Boolean is concatenated in its text form, True or False.
        sSql &= " , Creance_Infos_Foyer_Forcees = " & newInfosFoyer.bInfosFoyerForcees
        ' Nothing or an empty string becomes Null; any other value is quoted by ToTxtBDD. The name
        ' and first-name fields below have no such check and are always passed to ToTxtBDD.
        sSql &= " , Creance_TypeJustQf = " & IIf(newInfosFoyer.sTypeJustQf Is Nothing OrElse newInfosFoyer.sTypeJustQf.Length = 0, "Null", ToTxtBDD(newInfosFoyer.sTypeJustQf))
        sSql &= " , Creance_Nom_Utilisateur = " & ToTxtBDD(newInfosFoyer.sNomUtilisateur)
        sSql &= " , Creance_Prenom_Utilisateur = " & ToTxtBDD(newInfosFoyer.sPrenomUtilisateur)
        sSql &= " , Creance_Statut = " & IIf(newInfosFoyer.sStatut Is Nothing OrElse newInfosFoyer.sStatut.Length = 0, "Null", ToTxtBDD(newInfosFoyer.sStatut))
        sSql &= " , Bareme_Id = " & IIf(newInfosFoyer.iBaremeId = -1, "Null", newInfosFoyer.iBaremeId)
        sSql &= " WHERE Creance_Id = " & CreanceDest

        If Not BDD.ExecuteUpdate(sSql, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' The variable aids are recomputed only after the UPDATE, so the recalculation sees the
        ' new household values.
        CorrigerAidesVariablesCreance(CreanceDest)

        Return True
    End Function

    ''' <summary>
    ''' Applies new household information to one creance. It refuses closed periods, holds a block
    ''' on the creance while ModifierInfosFoyerCreanceEtCorrigerAidesVariables runs, then releases
    ''' that block. Every failure is reported by throwing.
    ''' </summary>
    Public Shared Sub PropagerInfosFoyerVersCreance(ByVal newInfosFoyer As Bareme.InfosFoyer, ByVal CreanceDest As Integer)
        Dim sSql As String
        Dim dsRes As DataSet
        Dim drCreanceDest As DataRow
        Dim iBlocageId As Integer

        dsRes = New DataSet

        'On ne doit pas modifier une période cloturée. 
        sSql = "  SELECT Creance_Lib, Hote_Id, Etab_Id, Periode_Id "
        sSql &= " FROM DRC_Creance "
        sSql &= " WHERE Creance_Id = " & CreanceDest

        If Not BDD.ExecuteSelect(sSql, "CreanceDest", dsRes, False) Then
            Throw New Exception(BDD.ErrorMessage)
        Else
            ' CreanceDest must exist, since the first row is read without a row-count check.
            drCreanceDest = dsRes.Tables("CreanceDest").Rows(0)
            ' The closed-period check runs before any block is taken, so a refused creance is
            ' never blocked.
            If IsPeriodeCloturee(CInt(drCreanceDest.Item("Etab_Id")), CInt(drCreanceDest.Item("Periode_Id"))) Then
                Throw New Exception("La créance '" & drCreanceDest.Item("Creance_Lib") & "' fait partie d'une période cloturée. Impossible de la modifier.")
            End If
        End If

        ' The returned block id is kept because DebloquerCreance needs it; -1 means the block was
        ' not obtained.
        iBlocageId = GererBlocage1Creance(CreanceDest, "Propagation des informations du foyer.", False)

        If iBlocageId = -1 Then
            Throw New Exception()
        End If

        'Maj de la creance elle-meme
        ModifierInfosFoyerCreanceEtCorrigerAidesVariables(CreanceDest, newInfosFoyer, False)

        ' Releases the block taken above, identified by iBlocageId.
        If Not DebloquerCreance(iBlocageId, False) Then
            Throw New Exception()
        End If

    End Sub

    ''' <summary>
    ''' Sums the forfait amount owed by a creance's sub-creances. The SQL groups them by forfait
    ''' amount and day count. Each group gives amount × (sum of sub-creance days) / forfait days,
    ''' cast to int by the PostgreSQL ::int syntax. Example: a 300 forfait over 30 days, with
    ''' sub-creances of 10 and 5 days, gives 300 × 15 / 30 = 150.
    ''' </summary>
    Public Shared Function GetTotalForfait(ByVal Creance_Id As Integer) As Integer
        Dim sSql As String
        Dim ds_Result As DataSet
        Dim iTotalForfait As Integer
        Dim drRow As DataRow

        ds_Result = New DataSet

        sSql = " SELECT ( Forfait_Mnt_Forfait * SUM(SousCreance_Nb_Jour) / Forfait_Nb_Jour)::int As TotalForfait"
        sSql &= " FROM DRC_SousCreance "
        sSql &= "   INNER JOIN DRC_Forfait ON DRC_Forfait.Forfait_Id = DRC_SousCreance.Forfait_Id "
        sSql &= " WHERE DRC_SousCreance.Creance_Id = " & Creance_Id
        sSql &= " GROUP BY Forfait_Mnt_Forfait, Forfait_Nb_Jour "

        If BDD.ExecuteSelect(sSql, "TotalForfait", ds_Result) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' -1 marks a query failure, after the message box; a creance with no sub-creances
            ' returns 0.
            Return (-1)
        End If

        iTotalForfait = 0
        For Each drRow In ds_Result.Tables(0).Rows
            If Not IsDBNull(drRow.Item("TotalForfait")) Then
                ' Each group total is added through implicit conversion from the row's Object
                ' value; Null totals are skipped.
                iTotalForfait += drRow.Item("TotalForfait")
            End If
        Next

        Return iTotalForfait
    End Function

    ''' <summary>
    ''' True when Forfait_Constat is not Null. On a query error, GererRetourErreur's result with
    ''' False as the fallback is returned. The forfait must exist, since row 0 is read directly.
    ''' </summary>
    Public Shared Function IsForfaitConstate(ByVal Forfait_Id As Integer) As Boolean
        Dim ds_Result As DataSet
        Dim sSql As String

        ds_Result = New DataSet

        sSql = "  SELECT (Forfait_Constat IS NOT Null) AS IsForfaitConstate"
        sSql &= " FROM DRC_Forfait "
        sSql &= " WHERE Forfait_Id = " & Forfait_Id

        If BDD.ExecuteSelect(sSql, "IsForfaitConstate", ds_Result) = False Then
            Return CType(GererRetourErreur(BDD.ErrorMessage, False), Boolean)
        Else
            Return CType(ds_Result.Tables("IsForfaitConstate").Rows(0).Item("IsForfaitConstate"), Boolean)
        End If
    End Function

    ''' <summary>
    ''' Creates a forfait row with an id from GetNextIdTable and returns that id, or -1 when the id
    ''' cannot be obtained. If the insert fails, GererRetourErreur's result with -1 as the fallback
    ''' is returned instead.
    ''' </summary>
    Public Shared Function InsererForfait(ByVal Periode_Id As Integer, ByVal Categorie_Id As String, ByVal Etab_Id As Integer, ByVal Regime_Id As Integer, ByVal MntPeriode As Integer, ByVal Nb_Jours As Integer, ByVal Mnt1jRO As Integer, ByVal bForfaitAvecBareme As Boolean, ByVal Bareme_Id As Integer, ByVal Mnt1jReversementSolidaire As Integer, Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Integer
        Dim sSql As String
        Dim iNewId As Integer

        iNewId = GetNextIdTable("DRC_Forfait", bThrowExceptionAuLieuDeMessageBox)
        If iNewId = -1 Then
            Return -1
        End If

        sSql = "INSERT INTO DRC_Forfait (Forfait_Id, Periode_Id, Categorie_Id, Etab_Id, Regime_Id, Forfait_Mnt_Forfait, Forfait_Nb_Jour, Forfait_Constat, Forfait_Mnt_1jRO, Forfait_Avec_Bareme, Bareme_Id, Forfait_Mnt_1j_Reversement_Solidaire) "
        sSql &= "VALUES ("
        sSql &= iNewId & ", "
        sSql &= Periode_Id & ", "
        sSql &= ToTxtBDD(Categorie_Id) & ", "
        sSql &= Etab_Id & ", "
        sSql &= Regime_Id & ", "
        sSql &= MntPeriode & ", "
        sSql &= Nb_Jours & ", "
        ' Forfait_Constat is always inserted as Null, so IsForfaitConstate returns False for a new
        ' forfait.
        sSql &= "Null, "
        sSql &= Mnt1jRO & ", "
        sSql &= bForfaitAvecBareme & ", "
        ' A Bareme_Id below 1 is stored as Null: 0 becomes Null, while 7 stays 7.
        sSql &= IIf(Bareme_Id < 1, "Null", Bareme_Id) & ", "
        sSql &= Mnt1jReversementSolidaire & ") "

        If Not BDD.ExecuteInsert(sSql, False) Then Return CType(GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox), Integer)

        Return iNewId
    End Function

    'On se sert du Forfait_Id et du SousCreance_Num pour créer les clef pour insérer dans la table des préstations.
    Public Shared Function CreationSousCreance(ByVal Creance_Id As Integer, ByVal Forfait_Id As Integer, ByVal Hote_Mode As Integer, ByVal Categorie_Id As String, ByVal Division_Divcod As String, ByVal Regime_Lib As String, ByVal Nb_Jour As Integer, ByVal SousCreance_Num As Integer) As Integer
        ' Rejects Forfait_Id -1, takes the next id from NextId('DRC_SousCreance'), and then
        ' inserts the row. It returns that id, or -1 after a message box on any failure.
        Dim iSousCreance_Id As Integer
        Dim sSql As String
        Dim ds_Result As DataSet

        If Forfait_Id = -1 Then
            msgBox.Show("Erreur dans CreationSousCreance", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return (-1)
        End If

        iSousCreance_Id = -1

        sSql = "SELECT NextId('DRC_SousCreance') "
        ds_Result = New DataSet

        If BDD.ExecuteSelect(sSql, "SousCreanceId", ds_Result, False) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return (iSousCreance_Id)
        End If

        ' The first column of the first row holds the id reserved for the new row.
        iSousCreance_Id = CType(ds_Result.Tables(0).Rows(0).Item(0), Integer)

        sSql = "INSERT INTO DRC_SousCreance (SousCreance_Id, Creance_Id, Forfait_Id, Hote_Mode, Categorie_Id, Division_Divcod, Regime_Lib, SousCreance_Nb_Jour, SousCreance_Num)"
        sSql &= "VALUES ("
        sSql &= iSousCreance_Id & ", "
        sSql &= Creance_Id & ", "
        sSql &= Forfait_Id & ", "
        sSql &= Hote_Mode & ", "
        sSql &= ToTxtBDD(Categorie_Id) & ", "
        sSql &= ToTxtBDD(Division_Divcod) & ", "
        sSql &= ToTxtBDD(Regime_Lib) & ", "
        sSql &= Nb_Jour & ", "
        sSql &= SousCreance_Num & ")"

        If BDD.ExecuteInsert(sSql, False) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The id was already taken from NextId, but it is reset to -1 so that the caller sees
            ' the failure.
            iSousCreance_Id = -1
        End If

        Return (iSousCreance_Id)
    End Function

    ''' <summary>
    ''' Rewrites every field of a sub-creance except Creance_Id and SousCreance_Num, showing a wait
    ''' cursor meanwhile. It returns False after a message box when Forfait_Id is -1 or the update
    ''' fails.
    ''' </summary>
    Public Shared Function ModificationSousCreance(ByVal SousCreance_Id As Integer, ByVal Forfait_Id As Integer, ByVal Hote_Mode As Mode, ByVal Categorie_Id As String, ByVal Division_Divcod As String, ByVal Regime_Lib As String, ByVal Nb_Jour As Integer) As Boolean
        Dim sSql As String
        Dim bReturn As Boolean

        bReturn = False

        ' The cursor is reset to Default before each of the three returns below.
        Cursor.Current = Cursors.WaitCursor

        If Forfait_Id = -1 Then
            msgBox.Show("Erreur dans ModificationSousCreance car le Forfait_Id vaut -1 ", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Cursor.Current = Cursors.Default
            Return bReturn
        End If

        sSql = "UPDATE DRC_SousCreance "
        sSql &= "SET "
        sSql &= "Forfait_Id = " & Forfait_Id & ", "
        ' The Mode value is stored as its integer, the same form that CreationSousCreance writes
        ' from its Integer parameter.
        sSql &= "Hote_Mode = " & CInt(Hote_Mode) & ", "
        sSql &= "Categorie_Id = " & ToTxtBDD(Categorie_Id) & ", "
        sSql &= "Division_Divcod = " & ToTxtBDD(Division_Divcod) & ", "
        sSql &= "Regime_Lib = " & ToTxtBDD(Regime_Lib) & ", "
        sSql &= "SousCreance_Nb_Jour = " & Nb_Jour & " "
        sSql &= "WHERE SousCreance_Id = " & SousCreance_Id

        If BDD.ExecuteUpdate(sSql, False) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Cursor.Current = Cursors.Default
            Return bReturn
        End If

        bReturn = True

        Cursor.Current = Cursors.Default

        Return bReturn
    End Function
End Class
