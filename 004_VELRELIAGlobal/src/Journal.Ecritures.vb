' Records accounting movements in the TSC_Journal and TSC_JournalEncaiss tables by building SQL
' INSERT text and running it through BDD. InsertJournal reserves an id with NextId, writes one
' debit or credit row and returns that id, which InsertJournalEncaiss then takes as Journal_Id to
' attach payment details. The refund and transfer helpers draw one piece number from
' NextValeur('Journal_Piece') and share it across every debit and credit they write through
' InsertDebitJournal and InsertCreditJournal. Only after all of those report success do they pass
' a text carrying that piece number to Evenement.SetEvenFiche.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Resources
Imports Ressources
Imports VELRELIA.Data
Imports VELRELIA.Data.Bdd
Imports VELRELIA.Environnement
Imports VELRELIA.Graphisme
Imports VELRELIA.Protocole
Imports VELRELIA.Validation

Imports VELRELIA.Conversion


Partial Public Class Journal

    ''' <summary>
    ''' Returns 0 when both amounts are zero or no id could be reserved, -1 when the insert fails
    ''' after reservation, and the new Journal_Id otherwise. Sentinel arguments become SQL Null: -1
    ''' for Hote_Id, Jet_Id and HoteMode, 0 for either amount and for Aide_Id, and the default
    ''' &amp;H7C7B for Solde_Avant.
    ''' </summary>
    Public Shared Function InsertJournal(ByVal Hote_Id As Integer, ByVal Jet_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantCredit As Integer, ByVal MontantDebit As Integer, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = &H7C7B, Optional ByVal Aide_Id As Integer = 0) As Integer
        InsertJournal = 0
        Dim rsNum As New DataSet
        ' A row needs at least one amount; both may be non-zero, since each goes to its own
        ' column.
        If (MontantCredit = 0 AndAlso MontantDebit = 0) Then
            MessageBox.Show("Une erreur est survenue lors de l'enregistrement de la transaction : toute transaction doit avoir un montant de débit ou de crédit", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If

        If BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", rsNum, False) = False Then
            Exit Function
        End If
        ' Setting the result here means a successful insert falls through to End Function and
        ' returns this id.
        InsertJournal = rsNum.Tables(0).Rows(0).Item(0)

        Dim sSQL As String
        sSQL = "INSERT INTO TSC_Journal "
        sSQL = sSQL & "(Journal_Id, Hote_Id, Jet_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id) "
        sSQL = sSQL & "VALUES ("
        sSQL = sSQL & CStr(InsertJournal) & ", "
        sSQL = sSQL & IIf(Hote_Id = -1, "Null", Hote_Id) & ", "
        sSQL = sSQL & IIf(Jet_Id = -1, "Null", Jet_Id) & ", "
        ' Journal_User comes from User_Nom, not from a parameter.
        sSQL = sSQL & Convert.ToTxtBDD(User_Nom) & ", "
        sSQL = sSQL & CStr(Journal_Piece) & ", "
        ' Tariff number, usage, VAT rate and anomaly are written as Null, and the tariff label as
        ' empty text.
        sSQL = sSQL & "Null, "
        sSQL = sSQL & "'', "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & IIf(MontantCredit = 0, "Null", MontantCredit) & ", "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & IIf(Solde_Avant = &H7C7B, "Null", Solde_Avant) & ", "
        sSQL = sSQL & IIf(HoteMode = -1, "Null", HoteMode) & ", "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & CStr(Journal_Acte) & ", "
        sSQL = sSQL & Convert.ToTxtBDD(Detail) & ", "
        sSQL = sSQL & IIf(MontantDebit = 0, "Null", MontantDebit) & ", "
        ' Journal_Date_Heure holds the time of writing while Journal_Date_Heure_Action holds
        ' DateAction, so an entry made today for yesterday keeps both dates.
        sSQL = sSQL & Convert.ToDateBDD(Now.ToString) & ", "
        sSQL = sSQL & Convert.ToDateBDD(DateAction.ToString) & ", "
        sSQL = sSQL & CStr(Compte_Id) & ", "
        sSQL = sSQL & IIf(Aide_Id = 0, "Null", Aide_Id) & " "
        sSQL = sSQL & ")"
        If Not BDD.ExecuteInsert(sSQL, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Adds payment details to an existing journal row and returns the insert result. Its own id is
    ''' drawn inside the statement by NextId, so it is not returned. Optional ids left at their
    ''' default &amp;HFFFFFFFF become Null.
    ''' </summary>
    Public Shared Function InsertJournalEncaiss(ByVal Journal_Id As Integer, ByVal sEtabPayeur As String, ByVal sLieuCompens As String, ByVal sNumCheque As String, ByVal sTitulaire As String, Optional ByVal PaiementService_Id As Integer = &HFFFFFFFF, Optional ByVal Appli_Id As Integer = &HFFFFFFFF, Optional ByVal bSepaSddFrst As Boolean = False, Optional ByVal sSepaRum As String = "", Optional ByVal BorneEncaiss As Integer = 0) As Boolean
        Dim sSQL As String
        sSQL = "INSERT INTO TSC_JournalEncaiss "
        sSQL = sSQL & "(JournalEncaiss_Id, Voyage_Id, Journal_Id, JournalEncaiss_Etab_Payeur, JournalEncaiss_Lieu_Compens, JournalEncaiss_Num_Chq, JournalEncaiss_Tireur, Be_Id, JournalEncaiss_Num_Fact, JournalEncaiss_Num_Remb, JournalEncaiss_PaiementService_Id, Appli_Id, JournalEncaiss_Borne, JournalEncaiss_Sepa_Sdd_Frst, JournalEncaiss_Sepa_Rum) "
        sSQL = sSQL & "VALUES ("
        sSQL = sSQL & "NextId('TSC_JournalEncaiss'), "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & CStr(Journal_Id) & ", "
        sSQL = sSQL & Convert.ToTxtBDD(sEtabPayeur) & ", "
        sSQL = sSQL & Convert.ToTxtBDD(sLieuCompens) & ", "
        sSQL = sSQL & Convert.ToTxtBDD(sNumCheque) & ", "
        sSQL = sSQL & Convert.ToTxtBDD(sTitulaire) & ", "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & "Null, "
        sSQL = sSQL & IIf(PaiementService_Id = &HFFFFFFFF, "Null", PaiementService_Id) & ", "
        sSQL = sSQL & IIf(Appli_Id = &HFFFFFFFF, "Null", Appli_Id) & ", "
        ' BorneEncaiss is written as given, 0 by default, never Null.
        sSQL = sSQL & BorneEncaiss & ", "
        ' The SEPA first-debit flag is stored only when a mandate reference is given; with an
        ' empty sSepaRum the column is Null whatever bSepaSddFrst holds.
        sSQL = sSQL & IIf(sSepaRum.Length = 0, "Null", bSepaSddFrst) & ", "
        sSQL = sSQL & Convert.ToTxtBDD(sSepaRum)
        sSQL = sSQL & ")"
        Return BDD.ExecuteInsert(sSQL, False)
    End Function

    ' Remboursement simple pour un hôte. Retourne le numéro de pièce ou -1 si erreur
    Public Shared Function InsertRemboursementSimple(ByVal _Hote_Id As Integer, ByVal MontantRemboursement As Integer, ByVal HoteMode As Integer, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_A_Debiter As Integer, ByVal Compte_A_Crediter As Integer) As Integer
        Dim rsPiece As New DataSet

        ' The piece number comes from a counter separate from Journal_Id, so both rows share it
        ' while each gets its own id.
        If Not BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", rsPiece, False) Then Return -1
        Dim _NumPiece As Integer = rsPiece.Tables(0).Rows(0).Item(0)

        ' A refund is two entries of the same amount for one host: a debit on Compte_A_Debiter and
        ' a credit on Compte_A_Crediter. A refund of 1500 thus writes 1500 twice under one piece.
        ' A result below 1 from either call stops with -1.
        If InsertDebitJournal(_Hote_Id, _NumPiece, MontantRemboursement, HoteMode, Acte.Remboursement, Detail, DateAction, Compte_A_Debiter, &H7C7B, 0) < 1 Then Return -1
        If InsertCreditJournal(_Hote_Id, _NumPiece, MontantRemboursement, HoteMode, Acte.Remboursement, Detail, DateAction, Compte_A_Crediter, &H7C7B, 0) < 1 Then Return -1

        ' The amount is held as an integer and turned into a decimal by AmountToDecimal for the
        ' event text.
        Evenement.SetEvenFiche(_Hote_Id, Acte.Remboursement, "Remboursement de " & Convert.AmountToDecimal(MontantRemboursement) & " " & VELRELIA.Environnement.Environnement.GetCurrencySymbol() & " (Pièce : " & _NumPiece & ")")

        Return _NumPiece
    End Function

    ' Transfert simple. Retourne le numéro de pièce ou -1 si erreur
    Public Shared Function InsertTransfertSimple(ByVal _Hote_Id_Donat As Integer, ByVal _Compte_Id_Donat As Integer, ByVal HoteMode_Donat As Integer, ByVal Detail_Donat As String, ByVal _Hote_Id_Benef As Integer, ByVal _Compte_Id_Benef As Integer, ByVal HoteMode_Benef As Integer, ByVal Detail_Benef As String, ByVal MontantTransfert As Integer, ByVal DateAction As Date) As Integer
        Dim rsPiece As New DataSet

        ' Zero or negative amounts are refused before a piece number is drawn.
        If MontantTransfert <= 0 Then Return -1

        ' Details are cut to at most 50 characters; a 70-character text keeps its first 50,
        ' shorter ones are unchanged. The cut text feeds both the journal rows and the events.
        Detail_Donat = Detail_Donat.Substring(0, Math.Min(Detail_Donat.Length, 50))
        Detail_Benef = Detail_Benef.Substring(0, Math.Min(Detail_Benef.Length, 50))
        If Not BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", rsPiece, False) Then Return -1
        Dim _NumPiece As Integer = rsPiece.Tables(0).Rows(0).Item(0)

        ' Four entries share the piece: the donor is debited on _Compte_Id_Donat and credited on
        ' account 0, the beneficiary is debited on account 0 and credited on _Compte_Id_Benef.
        ' Transferring 200 writes 200 four times, and account 0 gets a matching credit and debit.
        If InsertDebitJournal(_Hote_Id_Donat, _NumPiece, MontantTransfert, HoteMode_Donat, Acte.Transfert, Detail_Donat, DateAction, _Compte_Id_Donat, &H7C7B, 0) < 1 Then Return -1
        If InsertCreditJournal(_Hote_Id_Donat, _NumPiece, MontantTransfert, HoteMode_Donat, Acte.Transfert, Detail_Donat, DateAction, 0, &H7C7B, 0) < 1 Then Return -1
        If InsertDebitJournal(_Hote_Id_Benef, _NumPiece, MontantTransfert, HoteMode_Benef, Acte.Transfert, Detail_Benef, DateAction, 0, &H7C7B, 0) < 1 Then Return -1
        If InsertCreditJournal(_Hote_Id_Benef, _NumPiece, MontantTransfert, HoteMode_Benef, Acte.Transfert, Detail_Benef, DateAction, _Compte_Id_Benef, &H7C7B, 0) < 1 Then Return -1

        ' Each party gets its own event, built from its own detail and the shared piece number.
        Evenement.SetEvenFiche(_Hote_Id_Donat, Acte.Transfert, Detail_Donat & " (Pièce : " & _NumPiece & ")")
        Evenement.SetEvenFiche(_Hote_Id_Benef, Acte.Transfert, Detail_Benef & " (Pièce : " & _NumPiece & ")")

        Return _NumPiece
    End Function

End Class
