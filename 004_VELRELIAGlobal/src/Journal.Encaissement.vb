' Records payments in the accounting journal and checks consumption quotas before a sale or
' reservation is accepted. IsQuotaOK reads the host's TSF_Quota rows for one application and
' refuses as soon as an applicable row would be exceeded by count or by amount, reporting the
' remaining balance through sSolde. The InsertEncaiss overloads funnel into one routine that takes
' a new journal id and piece number, writes the debit, each credit line and the payment-detail
' row, marks a deposit as cashed and logs an event on the host's record. InsertEncaissPartage does
' the same for a payment split across several hosts, while the InsertCreditJournal and
' InsertDebitJournal overloads route to InsertJournal with the other amount set to zero.
#Region "Imports"
#If APPLI_CLIENT1 = True Then
Imports Ressources
Imports Message
#Else
Imports VELRELIA.Ressources
#End If

Imports System.Windows.Forms
Imports VELRELIA.Conversion
Imports VELRELIA.Config
Imports VELRELIA.Config.ValueList
Imports Infragistics.Win.UltraWinGrid
Imports System.Drawing
Imports VELRELIA.BDD
Imports System.Data.SqlClient
Imports VELRELIA.Validation
Imports VELRELIA.Protocole
Imports VELRELIA.Graphisme
Imports VELRELIA.MsgBox.MsgBoxWindows
Imports VELRELIA.Environnement
Imports VELRELIA.Data
Imports Infragistics.Win
Imports VELRELIA.Global.Variables

#End Region

Partial Public Class Journal

    ' -- Permet la vérification de quota au moment d'encaisser
    ' -- ou de valider une réservation
    '
    ' En retour : sSolde = X/Y  Le reste à consommer / la quantité autorisée
    Public Shared Function IsQuotaOK(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer, ByVal _Qte As Integer, ByVal _Montant As Integer, ByVal _bTenirCompteReservFutures As Boolean, Optional ByVal _QteTous As Integer = 0, Optional ByVal _MontantTous As Integer = 0, Optional ByRef sSolde As String = "") As Boolean
        ' Returns True when the UseQuota parameter is off, when the host has no quota row for this
        ' application, or when every applicable row is still within its limit; each row is
        ' applicable only if its terminal filter, its period for _Jour and its usage all match.
        Dim dataSet As New DataSet
        Dim sSQL As String

        If CBool(ListParametre("UseQuota").Parametre_Valeur) Then

            ' -- Récupération des quotas de l'hôte
            sSQL = "SELECT * "
            sSQL &= " FROM TSF_Quota "
            sSQL &= " WHERE Hote_Id = " & _Hote_Id
            sSQL &= "	AND Appli_Id = " & CInt(_Appli)

            ' On a query failure the error is shown and Return Nothing yields False from a Boolean
            ' function, so the caller sees a refusal.
            If Not BDD.ExecuteSelect(sSQL, "Liste", dataSet) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            Else
                Dim bPeriodeOk As Boolean
                Dim bBorneOk As Boolean
                Dim bUsageOk As Boolean
                Dim _dateDebutQuota As Date
                Dim _dateFinQuota As Date
                Dim iUsage As Usage

                '-- Si au moins un quota
                If dataSet.Tables(0).Rows.Count > 0 Then
                    For Each row As DataRow In dataSet.Tables(0).Rows
                        ' Both flags are reset per row, so a row whose terminal does not match
                        ' never reaches the period or usage checks.
                        bBorneOk = False
                        bPeriodeOk = False

                        '-- vérif Quota borne
                        If IsDBNull(row("Quota_Borne")) OrElse row("Quota_Borne") = 0 Then
                            bBorneOk = True
                        Else
                            Select Case _Appli

                                ' For these applications Quota_Borne is a bit mask: with a mask of
                                ' 5 (bits 0 and 2 set) the check passes only if IsBitTrue reports
                                ' the bit for _NumBorne as set.
                                Case Appli.Self, Appli.Cafeteria, Appli.Retard, Appli.Photocopie
                                    bBorneOk = Conversion.Convert.IsBitTrue(CInt(row("Quota_Borne")), _NumBorne)

                                ' For access control Quota_Borne holds a single terminal number
                                ' that must equal _NumBorne exactly; any other application leaves
                                ' bBorneOk False and the row is skipped.
                                Case Appli.Acces
                                    bBorneOk = (CInt(row("Quota_Borne")) = _NumBorne)
                            End Select
                        End If

                        If bBorneOk Then
                            ' GetPeriodeQuota both decides whether _Jour falls in a quota period
                            ' and fills the start and end dates used by the counting calls below.
                            bPeriodeOk = GetPeriodeQuota(_Jour, row("Quota_Frequence"), row("Quota_Debut"), row("Quota_Fin"), _dateDebutQuota, _dateFinQuota)
                        End If

                        iUsage = CType(row("Quota_Usage"), Usage)
                        ' Usage.Tous is mapped to -1, the marker used below for a quota that
                        ' covers every usage.
                        iUsage = CInt(IIf(iUsage = Usage.Tous, -1, iUsage))

                        If bPeriodeOk AndAlso (iUsage = -1 OrElse iUsage = _Usage) Then
                            Dim _iNbPassages As Integer

                            ' A row with a quantity is checked by number of passages; otherwise it
                            ' is checked by amount against Quota_Mnt.
                            If Not IsDBNull(row("Quota_Qte")) Then

                                '-- Vérification par quantité
                                _iNbPassages = GetNbPassages(_Appli, _Hote_Id, iUsage, _dateDebutQuota, _dateFinQuota, row("Quota_Borne"))

                                ' Future reservations are counted only from the later of now and
                                ' the quota start up to the quota end, so past days are not
                                ' counted twice with the passages already recorded.
                                If _bTenirCompteReservFutures Then
                                    ' An all-usage Self quota adds the future reservations of each
                                    ' meal usage enabled in the configuration; any other case
                                    ' counts only the requested usage.
                                    If iUsage = -1 AndAlso _Appli = Appli.Self Then
                                        ' -- On compte le nb de passages en tenant compte des réservations futures
                                        ' dans le cas d'une vente SELF TACTILE
                                        If ConfigGeneral.Config_Pdj_Use Then _iNbPassages += Reserv.GetNbReservFutur(_Hote_Id, CDate(IIf(Now < _dateDebutQuota, _dateDebutQuota, Now)), _dateFinQuota, _Appli, Usage.Petit_Dejeuner, CInt(row("Quota_Borne")))
                                        If ConfigGeneral.Config_Coll_Use Then _iNbPassages += Reserv.GetNbReservFutur(_Hote_Id, CDate(IIf(Now < _dateDebutQuota, _dateDebutQuota, Now)), _dateFinQuota, _Appli, Usage.Collation, CInt(row("Quota_Borne")))
                                        If ConfigGeneral.Config_Dej_Use Then _iNbPassages += Reserv.GetNbReservFutur(_Hote_Id, CDate(IIf(Now < _dateDebutQuota, _dateDebutQuota, Now)), _dateFinQuota, _Appli, Usage.Dejeuner, CInt(row("Quota_Borne")))
                                        If ConfigGeneral.Config_Gout_Use Then _iNbPassages += Reserv.GetNbReservFutur(_Hote_Id, CDate(IIf(Now < _dateDebutQuota, _dateDebutQuota, Now)), _dateFinQuota, _Appli, Usage.Gouter, CInt(row("Quota_Borne")))
                                        If ConfigGeneral.Config_Din_Use Then _iNbPassages += Reserv.GetNbReservFutur(_Hote_Id, CDate(IIf(Now < _dateDebutQuota, _dateDebutQuota, Now)), _dateFinQuota, _Appli, Usage.Diner, CInt(row("Quota_Borne")))
                                    Else
                                        _iNbPassages += Reserv.GetNbReservFutur(_Hote_Id, CDate(IIf(Now < _dateDebutQuota, _dateDebutQuota, Now)), _dateFinQuota, _Appli, _Usage, CInt(row("Quota_Borne")))
                                    End If
                                End If

                                ' For an all-usage quota the larger of the per-usage and all-usage
                                ' quantities is used; _Qte is overwritten, so later rows also see
                                ' that larger value.
                                If iUsage = -1 Then
                                    _Qte = Math.Max(_Qte, _QteTous)
                                End If

                                If iUsage = -1 OrElse iUsage = _Usage Then
                                    ' The balance is the allowed quantity minus passages and the
                                    ' current request: with Quota_Qte 5, 3 passages and _Qte 1 it
                                    ' gives "1/5"; each matching row overwrites sSolde.
                                    sSolde = (row("Quota_Qte") - (_iNbPassages + _Qte)).ToString & "/" & row("Quota_Qte")
                                End If

                                ' Reaching the limit already refuses: with Quota_Qte 5, 4 passages
                                ' and _Qte 1 the total is 5, 5 >= 5, so an anomaly line is added
                                ' to the report and False is returned.
                                If (_iNbPassages + _Qte) >= row("Quota_Qte") Then
                                    Variables.Rapport.Add(String.Format("{0} ({1})", rmAnomalie.GetString(10S), ((_iNbPassages + _Qte).ToString & "/" & row("Quota_Qte"))), Color.Red)
                                    Return False
                                End If
                            Else

                                '-- Vérification par montant
                                Dim _iMntConso As Integer

                                ' GetTotal supplies the amount already consumed over the same
                                ' period, terminal filter and usage as the passage count.
                                _iMntConso = GetTotal(_Appli, _Hote_Id, iUsage, _dateDebutQuota, _dateFinQuota, row("Quota_Borne"))

                                If iUsage = -1 Then
                                    _Montant = Math.Max(_Montant, _MontantTous)
                                End If

                                If iUsage = -1 OrElse iUsage = _Usage Then
                                    ' The amount balance carries the currency symbol on both
                                    ' sides, e.g. Quota_Mnt 1000 with 700 consumed and 200
                                    ' requested gives "100" + symbol + "/1000" + symbol.
                                    sSolde = (row("Quota_Mnt") - (_iMntConso + _Montant)).ToString & GetCurrencySymbol() & "/" & row("Quota_Mnt") & GetCurrencySymbol()
                                End If

                                ' Unlike the quantity test, the amount test allows reaching the
                                ' limit exactly: 900 consumed plus 100 requested against 1000 is
                                ' accepted, only 1001 or more is refused.
                                If (_iMntConso + _Montant) > row("Quota_Mnt") Then
                                    Variables.Rapport.Add(String.Format("{0} ({1})", rmAnomalie.GetString(10S), AmountToDecimal(_iMntConso + _Montant) & "/" & AmountToDecimal(row("Quota_Mnt"))), Color.Red)
                                    Return False
                                End If
                            End If
                        End If
                    Next
                    Return True
                Else
                    Return True
                End If
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Wraps a single credit in a list and forwards with no Jet_Id (-1), a new piece number and its
    ''' own connection and transaction.
    ''' </summary>
    Public Shared Function InsertEncaiss(ByVal _DetailCredit As DetailCredit, ByVal _DetailEncaiss As DetailEncaiss, ByVal _Compte_Debit As Integer, ByVal _Mnt_Debit As Integer, ByVal _TypeEncaissement As TypeEncaiss, ByVal _Hote_Id As Integer, Optional ByVal _Caution_Id As Integer = -1) As Boolean
        Dim lstCredits As New ArrayList
        lstCredits.Add(_DetailCredit)
        Return InsertEncaiss(lstCredits, _DetailEncaiss, _Compte_Debit, _Mnt_Debit, _TypeEncaissement, _Hote_Id, _Caution_Id, -1)
    End Function

    ''' <summary>
    ''' Journal-entry variant: records a CJ payment without host or deposit, may reuse an existing
    ''' piece number and always opens its own transaction.
    ''' </summary>
    Public Shared Function InsertEncaiss(ByVal _DetailCredit As DetailCredit, ByVal _DetailEncaiss As DetailEncaiss, ByVal _Compte_Debit As Integer, ByVal _Mnt_Debit As Integer, ByVal _Jet_Id As Integer, Optional ByVal _Journal_Piece As Integer = -1) As Boolean
        Dim lstCredits As New ArrayList
        lstCredits.Add(_DetailCredit)
        Return InsertEncaiss(lstCredits, _DetailEncaiss, _Compte_Debit, _Mnt_Debit, TypeEncaiss.CJ, -1, -1, _Jet_Id, _Journal_Piece, True)
    End Function

    ''' <summary>
    ''' List variant of the CJ entry, with a new piece number and its own transaction.
    ''' </summary>
    Public Shared Function InsertEncaiss(ByVal _DetailCredits As ArrayList, ByVal _DetailEncaiss As DetailEncaiss, ByVal _Compte_Debit As Integer, ByVal _Mnt_Debit As Integer, ByVal _Jet_Id As Integer) As Boolean
        Return InsertEncaiss(_DetailCredits, _DetailEncaiss, _Compte_Debit, _Mnt_Debit, TypeEncaiss.CJ, -1, -1, _Jet_Id)
    End Function

    ''' <summary>
    ''' List variant for a host payment, with no Jet_Id, a new piece number and its own transaction.
    ''' </summary>
    Public Shared Function InsertEncaiss(ByVal _DetailCredits As ArrayList, ByVal _DetailEncaiss As DetailEncaiss, ByVal _Compte_Debit As Integer, ByVal _Mnt_Debit As Integer, ByVal _TypeEncaissement As TypeEncaiss, ByVal _Hote_Id As Integer, Optional ByVal _Caution_Id As Integer = -1) As Boolean
        Return InsertEncaiss(_DetailCredits, _DetailEncaiss, _Compte_Debit, _Mnt_Debit, _TypeEncaissement, _Hote_Id, _Caution_Id, -1)
    End Function

    Public Shared Function InsertEncaiss(ByVal _DetailCredits As ArrayList, ByVal _DetailEncaiss As DetailEncaiss, ByVal _Compte_Debit As Integer, ByVal _Mnt_Debit As Integer, ByVal _TypeEncaissement As TypeEncaiss, ByVal _Hote_Id As Integer, ByVal _Caution_Id As Integer, ByVal _Jet_Id As Integer, Optional ByRef _Journal_Piece As Integer = -1, Optional ByVal _Connect As Boolean = True) As Boolean
        ' Core routine: when _Connect is True it opens the connection and owns the transaction;
        ' when False the caller's open transaction is used and neither committed nor closed here.
        Dim dsJournal As New DataSet
        Dim dsPiece As New DataSet
        Dim iJournal_Id As Integer
        Dim sSQL As String
        Dim sDetail As String
        Dim bOk As Boolean = True

        ' An empty list, or one whose first item is not a DetailCredit, returns False before any
        ' database work.
        If _DetailCredits.Count > 0 AndAlso _DetailCredits(0).GetType Is GetType(DetailCredit) Then
            If _Connect Then bOk = BDD.Open()
            If bOk AndAlso _Connect Then bOk = BDD.BeginTransaction(False)
            ' The new journal id is reserved inside the transaction; it is used for the debit line
            ' and later for the payment-detail row.
            If bOk Then bOk = BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", dsJournal, False)

            If bOk Then
                iJournal_Id = CInt(dsJournal.Tables(0).Rows(0)(0))

                ' A piece of -1 asks for a new number from the Journal_Piece sequence; since the
                ' parameter is ByRef, the caller gets back the number that was assigned.
                If _Journal_Piece = -1 Then
                    bOk = BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", dsPiece, False)
                    If bOk Then _Journal_Piece = CInt(dsPiece.Tables(0).Rows(0)(0))
                End If
            End If

            ' The debit line is written first, then every credit line under the same piece number,
            ' so the piece groups the whole payment.
            If bOk Then bOk = EncaissDebit(iJournal_Id, _Compte_Debit, _Journal_Piece, _Mnt_Debit, _DetailEncaiss.Date_Heure, _DetailEncaiss.Detail_Vente, _TypeEncaissement, _Hote_Id, _Caution_Id, _Jet_Id)

            If bOk Then
                ' The first failing credit line stops the loop and leads to the rollback below.
                For i As Integer = 0 To _DetailCredits.Count - 1
                    If Not EncaissCredit(CType(_DetailCredits(i), DetailCredit), _Journal_Piece, _DetailEncaiss.Date_Heure, _DetailEncaiss.Detail_Vente, _TypeEncaissement, _Hote_Id, _Caution_Id, _Jet_Id) Then
                        bOk = False
                        Exit For
                    End If
                Next
            End If

            ' The cheque and payment-service details are attached to the debit journal id, with
            ' the terminal number taken from _DetailEncaiss.
            If bOk Then bOk = InsertJournalEncaiss(iJournal_Id, _DetailEncaiss.Etab_Payeur, _DetailEncaiss.Lieu_Compens, _DetailEncaiss.Num_Cheque, _DetailEncaiss.Nom_Tireur, _DetailEncaiss.PaiementService_Id, _DetailEncaiss.Appli_Id, False, "", _DetailEncaiss.Borne)

            ' A deposit payment also stamps the TSC_Caution row with the current time and marks it
            ' as cashed, inside the same transaction.
            If bOk AndAlso _TypeEncaissement = TypeEncaiss.Caution Then
                sSQL = "UPDATE TSC_Caution "
                sSQL &= "SET "
                sSQL &= "	Caution_Date_Enreg = " & Conversion.Convert.ToDateBDD(Now.ToString()) & ", "
                sSQL &= "	Caution_Encaisse = True "
                sSQL &= "WHERE Caution_Id = " & _Caution_Id & " "
                bOk = BDD.ExecuteUpdate(sSQL, False)
            End If

            ' CJ entries log no event; other types log one on the host's record, e.g. a DRC
            ' payment on account -2 reads "Encaissement DRC par Internet de" followed by the
            ' amount, the currency symbol and the piece number.
            If bOk AndAlso _TypeEncaissement <> TypeEncaiss.CJ Then
                sDetail = "Encaissement"
                sDetail &= IIf(_TypeEncaissement = TypeEncaiss.DRC, " DRC", "")
                sDetail &= IIf(_Compte_Debit = -2, " par Internet", "")
                sDetail &= " de "
                sDetail &= AmountToDecimal(_Mnt_Debit) & " "
                sDetail &= GetCurrencySymbol() & " (Pièce : " & _Journal_Piece & ")"
                Evenement.SetEvenFiche(_Hote_Id, Acte.Encaissement, sDetail)
            End If

            If bOk AndAlso _Connect Then bOk = BDD.CommitTransaction(False)

            ' Any failing step rolls back, including when the transaction belongs to the caller.
            If Not bOk Then
                BDD.RollbackTransaction()
                Return False
            End If

            ' A failure to close after a successful commit still returns False, although the
            ' entries are already stored.
            If _Connect AndAlso Not BDD.Close() Then Return False

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Split payment: one piece number is shared by all hosts, while each item of _lst_Mnt_Debit
    ''' gets its own journal id; an item's Code is the host id and its Libelle the amount charged to
    ''' that host.
    ''' </summary>
    Public Shared Function InsertEncaissPartage(ByVal _DetailCredits As ArrayList, ByVal _DetailEncaiss As DetailEncaiss, ByVal _Compte_Debit As Integer, ByVal _lst_Mnt_Debit As ArrayList, ByVal _TypeEncaissement As TypeEncaiss, ByVal _Hote_Id As Integer, ByVal _Caution_Id As Integer, ByVal _Jet_Id As Integer, Optional ByVal _Connect As Boolean = True) As Boolean
        Dim dsJournal As New DataSet
        Dim dsPiece As New DataSet
        Dim iJournal_Id As Integer
        Dim iJournal_Piece As Integer
        Dim sSQL As String
        Dim bOk As Boolean = True

        If _DetailCredits.Count > 0 AndAlso _DetailCredits(0).GetType Is GetType(DetailCredit) Then
            If _Connect Then bOk = BDD.Open()
            If bOk AndAlso _Connect Then bOk = BDD.BeginTransaction(False)
            ' The piece number is always new here; unlike InsertEncaiss, no existing piece can be
            ' passed in.
            If bOk Then bOk = BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", dsPiece, False)

            If bOk Then
                iJournal_Piece = CInt(dsPiece.Tables(0).Rows(0)(0))

                ' For each share, the debit, its payment-detail row (terminal 0) and the host's
                ' event are written in turn; the first failure stops the loop.
                For j As Integer = 0 To _lst_Mnt_Debit.Count - 1
                    If Not BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", dsJournal, False) Then
                        bOk = False
                        Exit For
                    End If

                    iJournal_Id = CInt(dsJournal.Tables(0).Rows(0)(0))

                    ' The share's host id from Code takes the place of _Hote_Id in the debit line,
                    ' so each host is charged only its own part.
                    If Not EncaissDebit(iJournal_Id, _Compte_Debit, iJournal_Piece, CInt(_lst_Mnt_Debit(j).Libelle), _DetailEncaiss.Date_Heure, _DetailEncaiss.Detail_Vente, _TypeEncaissement, CInt(_lst_Mnt_Debit(j).Code), _Caution_Id, _Jet_Id) Then
                        bOk = False
                        Exit For
                    End If

                    If Not InsertJournalEncaiss(iJournal_Id, _DetailEncaiss.Etab_Payeur, _DetailEncaiss.Lieu_Compens, _DetailEncaiss.Num_Cheque, _DetailEncaiss.Nom_Tireur, _DetailEncaiss.PaiementService_Id, _DetailEncaiss.Appli_Id, False, "", 0) Then
                        bOk = False
                        Exit For
                    End If

                    If _TypeEncaissement <> TypeEncaiss.CJ Then
                        ' The event records only that host's share and the common piece number,
                        ' not the full payment amount.
                        Evenement.SetEvenFiche(CLng(_lst_Mnt_Debit(j).Code), Acte.Encaissement, "Encaissement" & IIf(_TypeEncaissement = TypeEncaiss.DRC, " DRC", "") & " partagé dont " & AmountToDecimal(_lst_Mnt_Debit(j).Libelle) & " " & GetCurrencySymbol() & " sur cette personne (Pièce : " & iJournal_Piece & ")")
                    End If
                Next
            End If

            ' Credits are written once after all shares, under the common piece and the main
            ' _Hote_Id.
            If bOk Then
                For i As Integer = 0 To _DetailCredits.Count - 1
                    If Not EncaissCredit(CType(_DetailCredits(i), DetailCredit), iJournal_Piece, _DetailEncaiss.Date_Heure, _DetailEncaiss.Detail_Vente, _TypeEncaissement, _Hote_Id, _Caution_Id, _Jet_Id) Then
                        bOk = False
                        Exit For
                    End If
                Next
            End If

            ' The deposit update and the commit, rollback and close follow the same rules as in
            ' InsertEncaiss.
            If bOk AndAlso _TypeEncaissement = TypeEncaiss.Caution Then
                sSQL = "UPDATE TSC_Caution "
                sSQL &= "SET "
                sSQL &= "	Caution_Date_Enreg = " & Conversion.Convert.ToDateBDD(Now.ToString()) & ", "
                sSQL &= "	Caution_Encaisse = True "
                sSQL &= "WHERE Caution_Id = " & _Caution_Id & " "
                bOk = BDD.ExecuteUpdate(sSQL, False)
            End If

            If bOk AndAlso _Connect Then bOk = BDD.CommitTransaction(False)

            If Not bOk Then
                BDD.RollbackTransaction()
                Return False
            End If

            If _Connect AndAlso Not BDD.Close() Then Return False

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Journal-entry credit: no host (-1) and no host mode (-1), with the debit set to zero.
    ''' </summary>
    Public Shared Function InsertCreditJournal(ByVal Jet_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantCredit As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(-1, Jet_Id, Journal_Piece, MontantCredit, 0, -1, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' The Double amount is converted by AmountToInteger before the integer path is used; the debit
    ''' is zero.
    ''' </summary>
    Public Shared Function InsertCreditJournal(ByVal Hote_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantCredit As Double, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(Hote_Id, Journal_Piece, AmountToInteger(MontantCredit), 0, HoteMode, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' Host credit with an integer amount; the debit is zero.
    ''' </summary>
    Public Shared Function InsertCreditJournal(ByVal Hote_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantCredit As Integer, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(Hote_Id, Journal_Piece, MontantCredit, 0, HoteMode, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' Journal-entry debit: no host (-1) and no host mode (-1), with the credit set to zero.
    ''' </summary>
    Public Shared Function InsertDebitJournal(ByVal Jet_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantDebit As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(-1, Jet_Id, Journal_Piece, 0, MontantDebit, -1, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' The Double amount is converted by AmountToInteger; the credit is zero.
    ''' </summary>
    Public Shared Function InsertDebitJournal(ByVal Hote_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantDebit As Double, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(Hote_Id, Journal_Piece, 0, AmountToInteger(MontantDebit), HoteMode, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' Host debit with an integer amount; the credit is zero.
    ''' </summary>
    Public Shared Function InsertDebitJournal(ByVal Hote_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantDebit As Integer, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(Hote_Id, Journal_Piece, 0, MontantDebit, HoteMode, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' Both Double amounts are converted with AmountToInteger and the entry is written with no
    ''' Jet_Id (-1).
    ''' </summary>
    Public Shared Function InsertJournal(ByVal Hote_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantCredit As Double, ByVal MontantDebit As Double, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(Hote_Id, -1, Journal_Piece, AmountToInteger(MontantCredit), AmountToInteger(MontantDebit), HoteMode, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function

    ''' <summary>
    ''' Host entry with integer amounts, forwarded with no Jet_Id (-1).
    ''' </summary>
    Public Shared Function InsertJournal(ByVal Hote_Id As Integer, ByVal Journal_Piece As Integer, ByVal MontantCredit As Integer, ByVal MontantDebit As Integer, ByVal HoteMode As Integer, ByVal Journal_Acte As Acte, ByVal Detail As String, ByVal DateAction As Date, ByVal Compte_Id As Integer, Optional ByVal Solde_Avant As Integer = 31683, Optional ByVal Aide_Id As Integer = 0) As Integer
        Return InsertJournal(Hote_Id, -1, Journal_Piece, MontantCredit, MontantDebit, HoteMode, Journal_Acte, Detail, DateAction, Compte_Id, Solde_Avant, Aide_Id)
    End Function
End Class
