' Records credit collections in TSC_Journal and creates accounting accounts, as part of the
' Journal class. EncaissCredit writes a single journal line for ordinary collections. For the DRC
' type it splits the amount between a cancelled claim and a claim to return, writes up to two
' lines linked to the claim through DRC, and then rebalances that claim. DetailCredit,
' DetailEncaiss and DetailCloture are plain property holders whose defaults reach the database
' when callers leave them unset. InsertCompte and AjouterLiaisonCpt4CJ create account rows and
' affectation links, and each stops at its first failed statement without removing rows it has
' already written.
Option Strict Off
Option Explicit On

Imports VELRELIA.Conversion
Imports VELRELIA.Data
Imports VELRELIA.Data.Database

Partial Public Class Journal
    ''' <summary>
    ''' The value picked here decides which key column a journal line fills. CJ fills Jet_Id and
    ''' leaves Hote_Id Null. Caution fills Caution_Id. DRC switches EncaissCredit to the split path.
    ''' </summary>
    Public Enum TypeEncaiss
        Encaissement
        CJ
        Caution
        DRC
    End Enum

    Public Enum TypeTransf
        Transfert
        VersDRC
    End Enum

    ''' <summary>
    ''' Returns True only when every statement succeeds and False at the first failure. The caller's
    ''' _Hote_Id is used only when _Credit.Hote_Id is not above 0, and _Date_Heure becomes the
    ''' action date, while the row date is the current time.
    ''' </summary>
    Private Shared Function EncaissCredit(ByVal _Credit As DetailCredit, ByVal _Journal_Piece As Integer, ByVal _Date_Heure As Date, ByVal _Detail_Vente As String, ByVal _TypeEncaissement As TypeEncaiss, ByVal _Hote_Id As Integer, ByVal _Caution_Id As Integer, ByVal _Jet_Id As Integer) As Boolean
        Dim sSQL As String

        If _TypeEncaissement = TypeEncaiss.DRC Then
            Dim iMntCreanceAnnule As Integer = 0 'Montant à solder de la créance annulée
            Dim iMntCreanceARendre As Integer = 0 'Montant à solder de la créance à rendre
            Dim iSommeMntCreance As Integer
            Dim iDeviseRelationAnnuleId As Integer = 0
            Dim iDeviseRelationARendreId As Integer = 0
            ' If the preparation returns False, nothing is written. The four variables start at 0
            ' and are passed to it alongside the claim and hotel ids.
            If Not DRC.PreparerRepartitionEncaissDRC(_Credit.Creance_Id, _Credit.Hote_Id, iDeviseRelationAnnuleId, iMntCreanceAnnule, iDeviseRelationARendreId, iMntCreanceARendre) Then
                Return False
            End If
            ' The cancelled-claim amount is negated before comparing, so a negative balance caps
            ' the cancelled share. Example: a credit of 500 with iMntCreanceAnnule -300 gives
            ' min(500, 300) = 300 to the cancelled claim and 200 to the claim to return. With
            ' iMntCreanceAnnule 0, min(500, 0) = 0 and the whole 500 goes to the claim to return.
            iSommeMntCreance = Math.Min(_Credit.Mnt_Credit, -iMntCreanceAnnule)

            'Etape 2.1 : Répartition de l'encaissement entre la créance annulée et la créance à rendre
            Dim iMntJournalAnnule As Integer = iSommeMntCreance 'Montant à solder pour la créance annulée
            Dim iMntJournalARendre As Integer = _Credit.Mnt_Credit - iSommeMntCreance 'Montant à solder pour la créance à rendre

            'Etape 2.2 : Réalisation du solde des créances associées au crédit
            'Création de l'enregistrement pour la créance annulée'
            Dim RS As New DataSet
            Dim iJournal_Id As Integer

            ' A share of zero or less writes no row, so a DRC collection produces zero, one or two
            ' journal lines.
            If iMntJournalAnnule > 0 Then
                ' The id is fetched ahead of the insert because InsertJournalCreance needs it
                ' afterwards. The same RS is reused by the second fetch, and only its first
                ' table's first cell is read.
                If Not BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", RS, False) Then Return False
                iJournal_Id = CType(RS.Tables(0).Rows(0)(0), Integer)
                '----Insertion de la note de débit
                sSQL = "INSERT INTO TSC_Journal "
                sSQL = sSQL & vbTab & "(Journal_Id, Hote_Id, Jet_Id, Caution_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id) "
                sSQL = sSQL & "VALUES ("
                sSQL = sSQL & iJournal_Id & ", "
                ' Within this branch the type is always DRC, so these three IIf calls yield the
                ' hotel id, a Null Jet_Id and a Null Caution_Id.
                sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.CJ, "Null", IIf(_Credit.Hote_Id > 0, _Credit.Hote_Id, _Hote_Id)) & ", "
                sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.CJ, _Jet_Id, "Null") & ", "
                sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.Caution, _Caution_Id, "Null") & ", "
                sSQL = sSQL & Convert.ToTxtBDD(User_Nom) & ", "
                sSQL = sSQL & _Journal_Piece & ", "
                sSQL = sSQL & "Null, " 'Journal_Num_Tarif
                sSQL = sSQL & "'', " 'Journal_Lib_Tarif
                sSQL = sSQL & "Null, " 'Journal_Usage
                sSQL = sSQL & iMntJournalAnnule & ", " 'Journal_Mnt_Credit
                sSQL = sSQL & "Null, " 'Journal_Taux_Tva
                ' On this line the balance before is the cancelled claim's amount as prepared. The
                ' claim-to-return line writes Null here instead.
                sSQL = sSQL & iMntCreanceAnnule & ", " 'Journal_Solde_Avant
                sSQL = sSQL & "Null, " 'Journal_Mode
                sSQL = sSQL & "Null, " 'Journal_Anomalie
                ' Act code 1001 is written identically by all three inserts in this method.
                sSQL = sSQL & 1001 & ", " 'Journal_Acte
                sSQL = sSQL & Convert.ToTxtBDD(_Detail_Vente) & ", "
                sSQL = sSQL & "Null, " 'Journal_Mnt_Debit
                ' Journal_Date_Heure receives the current time, and the caller's date goes to
                ' Journal_Date_Heure_Action.
                sSQL = sSQL & Convert.ToDateBDD(Now.ToString) & ", "
                sSQL = sSQL & Convert.ToDateBDD(_Date_Heure) & ", "
                ' In the DRC path the account column receives the devise relation id from the
                ' preparation rather than the credit's Compte_Credit_Id.
                sSQL = sSQL & iDeviseRelationAnnuleId
                sSQL = sSQL & ")"
                If Not BDD.ExecuteInsert(sSQL, False) Then Return False

                ' A link count below 1 counts as failure. The cancelled-claim link passes 0 for
                ' both trailing amounts, whereas the claim-to-return link passes
                ' iMntCreanceARendre as the last one.
                If DRC.InsertJournalCreance(iJournal_Id, _Credit.Creance_Id, 0, 0) < 1 Then Return False
            End If

            If iMntJournalARendre > 0 Then
                'Création de l'enregistrement pour la créance à rendre'
                If Not BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", RS, False) Then Return False
                iJournal_Id = CType(RS.Tables(0).Rows(0)(0), Integer)
                '----Insertion de la note de débit
                sSQL = "INSERT INTO TSC_Journal "
                sSQL = sSQL & vbTab & "(Journal_Id, Hote_Id, Jet_Id, Caution_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id) "
                sSQL = sSQL & "VALUES ("
                sSQL = sSQL & iJournal_Id & ", "
                sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.CJ, "Null", IIf(_Credit.Hote_Id > 0, _Credit.Hote_Id, _Hote_Id)) & ", "
                sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.CJ, _Jet_Id, "Null") & ", "
                sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.Caution, _Caution_Id, "Null") & ", "
                sSQL = sSQL & Convert.ToTxtBDD(User_Nom) & ", "
                sSQL = sSQL & _Journal_Piece & ", "
                sSQL = sSQL & "Null, " 'Journal_Num_Tarif
                sSQL = sSQL & "'', " 'Journal_Lib_Tarif
                sSQL = sSQL & "Null, " 'Journal_Usage
                sSQL = sSQL & iMntJournalARendre & ", " 'Journal_Mnt_Credit
                sSQL = sSQL & "Null, " 'Journal_Taux_Tva
                sSQL = sSQL & "Null, " 'Journal_Solde_Avant
                sSQL = sSQL & "Null, " 'Journal_Mode
                sSQL = sSQL & "Null, " 'Journal_Anomalie
                sSQL = sSQL & 1001 & ", " 'Journal_Acte
                sSQL = sSQL & Convert.ToTxtBDD(_Detail_Vente) & ", "
                sSQL = sSQL & "Null, " 'Journal_Mnt_Debit
                sSQL = sSQL & Convert.ToDateBDD(Now.ToString) & ", "
                sSQL = sSQL & Convert.ToDateBDD(_Date_Heure) & ", "
                sSQL = sSQL & iDeviseRelationARendreId
                sSQL = sSQL & ")"
                If Not BDD.ExecuteInsert(sSQL, False) Then Return False

                If DRC.InsertJournalCreance(iJournal_Id, _Credit.Creance_Id, 0, iMntCreanceARendre) < 1 Then Return False
            End If

            ' Rebalancing runs once after both optional inserts, even when neither share was
            ' positive.
            If Not DRC.ReequilibrerCreance(_Credit.Creance_Id) Then Return False
        Else
            'On complète la table TSC_Journal avec l'encaissement du CREDIT
            sSQL = "INSERT INTO TSC_Journal "
            sSQL = sSQL & vbTab & "(Journal_Id, Hote_Id, Jet_Id, Caution_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id) "
            sSQL = sSQL & "VALUES ("
            ' NextId is called inside the INSERT because no later step needs the new id.
            sSQL = sSQL & "NextId('TSC_Journal'), "
            sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.CJ, "Null", IIf(_Credit.Hote_Id > 0, _Credit.Hote_Id, _Hote_Id)) & ", "
            sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.CJ, _Jet_Id, "Null") & ", "
            sSQL = sSQL & IIf(_TypeEncaissement = TypeEncaiss.Caution, _Caution_Id, "Null") & ", "
            sSQL = sSQL & Convert.ToTxtBDD(User_Nom) & ", "
            sSQL = sSQL & _Journal_Piece & ", "
            sSQL = sSQL & "Null, " 'Journal_Num_Tarif
            sSQL = sSQL & "'', " 'Journal_Lib_Tarif
            sSQL = sSQL & "Null, " 'Journal_Usage
            sSQL = sSQL & _Credit.Mnt_Credit & ", " 'Journal_Mnt_Credit
            sSQL = sSQL & "Null, " 'Journal_Taux_Tva
            ' Solde_Avant and Compte_Credit_Id come straight from the credit object, so an unset
            ' Compte_Credit_Id writes -1 as the account.
            sSQL = sSQL & _Credit.Solde_Avant & ", " 'Journal_Solde_Avant
            sSQL = sSQL & "Null, " 'Journal_Mode
            sSQL = sSQL & "Null, " 'Journal_Anomalie
            sSQL = sSQL & 1001 & ", " 'Journal_Acte
            sSQL = sSQL & Convert.ToTxtBDD(_Detail_Vente) & ", "
            sSQL = sSQL & "Null, " 'Journal_Mnt_Debit
            sSQL = sSQL & Convert.ToDateBDD(Now.ToString) & ", "
            sSQL = sSQL & Convert.ToDateBDD(_Date_Heure) & ", "
            sSQL = sSQL & _Credit.Compte_Credit_Id
            sSQL = sSQL & ")"
            If Not BDD.ExecuteInsert(sSQL, False) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' EncaissCredit reads Hote_Id, Creance_Id, Mnt_Credit, Solde_Avant and Compte_Credit_Id.
    ''' Hote_Id and Creance_Id feed the DRC preparation, and a Hote_Id of 0 defers to the method's
    ''' own hotel parameter.
    ''' </summary>
    Public Class DetailCredit
        Private _Hote_Id As Integer = 0
        Private _Creance_Id As Integer = 0
        Private _Mnt_ARendre As Integer = 0
        Private _Mnt_Credit As Integer = 0
        Private _Solde_Avant As Integer = 0
        ''' <summary>
        ''' Starts at -1 rather than 0. It is copied unchanged into Compte_Id by the non-DRC insert
        ''' when the caller never sets it.
        ''' </summary>
        Private _Compte_Credit_Id As Integer = -1

        Public Property Hote_Id() As Integer
            Get
                Return _Hote_Id
            End Get
            Set(ByVal Value As Integer)
                _Hote_Id = Value
            End Set
        End Property
        Public Property Creance_Id() As Integer
            Get
                Return _Creance_Id
            End Get
            Set(ByVal Value As Integer)
                _Creance_Id = Value
            End Set
        End Property
        Public Property Mnt_ARendre() As Integer
            Get
                Return _Mnt_ARendre
            End Get
            Set(ByVal Value As Integer)
                _Mnt_ARendre = Value
            End Set
        End Property
        Public Property Mnt_Credit() As Integer
            Get
                Return _Mnt_Credit
            End Get
            Set(ByVal Value As Integer)
                _Mnt_Credit = Value
            End Set
        End Property
        Public Property Solde_Avant() As Integer
            Get
                Return _Solde_Avant
            End Get
            Set(ByVal Value As Integer)
                _Solde_Avant = Value
            End Set
        End Property
        Public Property Compte_Credit_Id() As Integer
            Get
                Return _Compte_Credit_Id
            End Get
            Set(ByVal Value As Integer)
                _Compte_Credit_Id = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Strings default to empty, PaiementService_Id and Appli_Id start at -1, and Date_Heure starts
    ''' at the default Date value until set.
    ''' </summary>
    Public Class DetailEncaiss
        Private _Appli_Id As Appli = -1
        Private _Borne As Integer = 0
        Private _Etab_Payeur As String = ""
        Private _Lieu_Compens As String = ""
        Private _MoyPaiement_Lib As String = ""
        Private _Num_Cheque As String = ""
        Private _Nom_Tireur As String = ""
        Private _Detail_Vente As String = ""
        Private _Date_Heure As Date
        Private _PaiementService_Id As Integer = -1

        Public Property Appli_Id() As Appli
            Get
                Return _Appli_Id
            End Get
            Set(ByVal Value As Appli)
                _Appli_Id = Value
            End Set
        End Property
        Public Property Borne() As Integer
            Get
                Return _Borne
            End Get
            Set(ByVal Value As Integer)
                _Borne = Value
            End Set
        End Property
        Public Property Etab_Payeur() As String
            Get
                Return _Etab_Payeur
            End Get
            Set(ByVal Value As String)
                _Etab_Payeur = Value
            End Set
        End Property
        Public Property Lieu_Compens() As String
            Get
                Return _Lieu_Compens
            End Get
            Set(ByVal Value As String)
                _Lieu_Compens = Value
            End Set
        End Property
        Public Property MoyPaiement_Lib() As String
            Get
                Return _MoyPaiement_Lib
            End Get
            Set(ByVal Value As String)
                _MoyPaiement_Lib = Value
            End Set
        End Property
        Public Property Num_Cheque() As String
            Get
                Return _Num_Cheque
            End Get
            Set(ByVal Value As String)
                _Num_Cheque = Value
            End Set
        End Property
        Public Property Nom_Tireur() As String
            Get
                Return _Nom_Tireur
            End Get
            Set(ByVal Value As String)
                _Nom_Tireur = Value
            End Set
        End Property
        Public Property Detail_Vente() As String
            Get
                Return _Detail_Vente
            End Get
            Set(ByVal Value As String)
                _Detail_Vente = Value
            End Set
        End Property
        Public Property Date_Heure() As Date
            Get
                Return _Date_Heure
            End Get
            Set(ByVal Value As Date)
                _Date_Heure = Value
            End Set
        End Property
        Public Property PaiementService_Id() As Integer
            Get
                Return _PaiementService_Id
            End Get
            Set(ByVal Value As Integer)
                _PaiementService_Id = Value
            End Set
        End Property
    End Class


    ''' <summary>
    ''' The constructor sets everything except NumOr, which stays at -1 until assigned.
    ''' </summary>
    Public Class DetailCloture
        Private _Error As String = ""
        Private _etabId As Integer = 0
        Private _frm As Object
        Private _listMois As System.Collections.Generic.List(Of Date)
        Private _NumOr As Integer = -1

        Public Sub New(ByVal listMois As System.Collections.Generic.List(Of Date), ByVal etabId As Integer, ByVal frm As Object, ByRef sError As String)
            _listMois = listMois
            _etabId = etabId
            _frm = frm
            ' sError is declared ByRef, but only its value is copied, so later changes to the
            ' Error property do not reach the caller's variable.
            _Error = sError
        End Sub

        Public Property [Error]() As String
            Get
                Return _Error
            End Get
            Set(ByVal Value As String)
                _Error = Value
            End Set
        End Property
        Public Property EtabId() As Integer
            Get
                Return _etabId
            End Get
            Set(ByVal Value As Integer)
                _etabId = Value
            End Set
        End Property
        Public Property Frm() As Object
            Get
                Return _frm
            End Get
            Set(ByVal Value As Object)
                _frm = Value
            End Set
        End Property
        Public Property ListMois() As System.Collections.Generic.List(Of Date)
            Get
                Return _listMois
            End Get
            Set(ByVal Value As System.Collections.Generic.List(Of Date))
                _listMois = Value
            End Set
        End Property
        Public Property NumOr() As Integer
            Get
                Return _NumOr
            End Get
            Set(ByVal Value As Integer)
                _NumOr = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Returns the new Compte_Id, or -1 after showing the database error in a message box. The
    ''' steps run in order: choose a free code, reserve an id, adjust the label, insert the account,
    ''' link it to establishments, and optionally add a payment method. A failure after the account
    ''' insert still returns -1, with the account row already present.
    ''' </summary>
    Public Shared Function InsertCompte(ByVal sNomCompte As String, _
                                        ByVal sCptAffect As String, _
                                        ByVal bTenterSansSousNumerotation As Boolean, _
                                        Optional ByVal sLibCourtMoyPaiement As String = "") As Integer
        'Cette fonction renvois l éventuel compteId crée ou -1 en cas d erreur

        Dim rowCpt As DataRow
        Dim bTrouve As Boolean
        Dim sSQL As String
        Dim sSuffixe As String
        Dim iSuffixe As Integer
        Dim iCompteId As Integer
        Dim ds As New DataSet

        'On génère un numéro de compte libre
        '-----------------------------------
        sSQL = "  SELECT Compte_Cpt_Affect "
        sSQL = sSQL & " FROM TSC_Compte "
        ' The LIKE prefix loads every code that begins with sCptAffect, including longer ones, and
        ' the suffix search compares against this list only.
        sSQL = sSQL & " WHERE Compte_Cpt_Affect LIKE " & Convert.ToTxtBDD(sCptAffect & "%") & " "
        sSQL = sSQL & " ORDER BY Compte_Cpt_Affect "

        If Not BDD.ExecuteSelect(sSQL, "CompteNumDispo", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        bTrouve = False
        sSuffixe = ""

        'On test si un coup sans sous suffixe ne serait pas libre
        '--------------------------------------------------------
        If bTenterSansSousNumerotation Then
            bTrouve = True
            sSuffixe = ""
            For Each rowCpt In ds.Tables("CompteNumDispo").Rows
                If rowCpt!Compte_Cpt_Affect = sCptAffect Then
                    bTrouve = False
                    Exit For
                End If
            Next
        End If

        'On génère un suffixe croissant
        '------------------------------
        iSuffixe = 0
        ' Suffixes 1, 2, 3 and so on are appended directly to the code until one matches no loaded
        ' row. Example: with "512", "5121" and "5122" present and sCptAffect "512", the loop tries
        ' "5121", then "5122", then settles on "5123". The loop ends because the loaded list is
        ' finite.
        While Not bTrouve
            iSuffixe = iSuffixe + 1
            bTrouve = True
            sSuffixe = CStr(iSuffixe)
            For Each rowCpt In ds.Tables("CompteNumDispo").Rows
                If rowCpt!Compte_Cpt_Affect = sCptAffect & sSuffixe Then
                    bTrouve = False
                    Exit For
                End If
            Next
        End While

        'Le compteId
        '-----------
        If Not BDD.ExecuteSelect(" SELECT NextId('TSC_Compte') ", "Compte_Id", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        Else
            iCompteId = CType(ds.Tables("Compte_Id").Rows(0).Item(0), Integer)
        End If

        'on teste si le nom est ok
        '-------------------------
        sSQL = "  SELECT * "
        sSQL = sSQL & " FROM TSC_Compte "
        sSQL = sSQL & " WHERE Compte_Lib = " & Convert.ToTxtBDD(sNomCompte)

        If Not BDD.ExecuteSelect(sSQL, "CompteNomExistant", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        Else
            ' An existing account with the same label causes one dot to be appended, so "Caisse"
            ' becomes "Caisse.". The dotted label is not queried again.
            If ds.Tables("CompteNomExistant").Rows.Count > 0 Then
                sNomCompte = sNomCompte & "."
            End If
        End If

        'On créé le compte
        '-----------------
        sSQL = "INSERT INTO TSC_Compte "
        sSQL = sSQL & "(Compte_Id, Compte_Lib, Compte_Cpt_Affect, Appli_Id) "
        sSQL = sSQL & "VALUES ("
        sSQL = sSQL & iCompteId & ", "
        sSQL = sSQL & Convert.ToTxtBDD(sNomCompte) & ", "
        ' The stored code is sCptAffect untrimmed plus the chosen suffix, which is empty when the
        ' bare code was free.
        sSQL = sSQL & Convert.ToTxtBDD(sCptAffect & sSuffixe) & ", "
        sSQL = sSQL & "Null " 'Appli_Id
        sSQL = sSQL & ")"

        If Not BDD.ExecuteInsert(sSQL, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        'on associe le compte crée a toous les etablissement
        sSQL = "INSERT INTO TSC_CompteEtab "
        sSQL = sSQL & " SELECT " & iCompteId & ", TSF_Etab.Etab_Id FROM TSF_Etab "

        If Not BDD.ExecuteInsert(sSQL, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        'On crée le compte dans la table des Moyens de paiements si le compte affecte une 5
        If sCptAffect.Trim.StartsWith("5") Then
            sSQL = "INSERT INTO TSC_MoyPaiement "
            sSQL = sSQL & "(MoyPaiement_Id, MoyPaiement_Lib, MoyPaiement_Abreviation, Compte_Id) "
            sSQL = sSQL & "VALUES ( "
            sSQL = sSQL & "NextId('TSC_MoyPaiement'), "
            sSQL = sSQL & Convert.ToTxtBDD(sNomCompte) & ", "
            sSQL = sSQL & Convert.ToTxtBDD(sLibCourtMoyPaiement) & ", "
            sSQL = sSQL & iCompteId & " "
            sSQL = sSQL & ") "
            If Not BDD.ExecuteInsert(sSQL, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
        End If
        Return iCompteId
    End Function

    ''' <summary>
    ''' For every existing affectation row in the four listed applications, inserts a new
    ''' affectation with the same Etab_Id and application that points at iCpt4Cj. Example: rows
    ''' (Etab 3, JTA) and (Etab 3, JEM) produce two new rows for establishment 3. Duplicate source
    ''' rows produce duplicate inserts.
    ''' </summary>
    Private Shared Function AjouterLiaisonCpt4CJ(ByVal iCpt4Cj As Integer) As Boolean
        Dim ds As DataSet
        Dim rowTypeAppli As DataRow
        Dim sSQL As String

        ds = New DataSet

        sSQL = "  SELECT Etab_Id, CptAffect_Application "
        sSQL = sSQL & " FROM TSC_CptAffect "
        sSQL = sSQL & " WHERE CptAffect_Application IN ("
        sSQL = sSQL & Appli.AGDE & ", "
        sSQL = sSQL & Appli.JTA & ", "
        sSQL = sSQL & Appli.VigieTalon & ", "
        sSQL = sSQL & Appli.JEM & " "
        sSQL = sSQL & " ) "
        If Not BDD.ExecuteSelect(sSQL, "CptAffect_Application", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' Tables(0) is the only table this fresh DataSet holds. With no matching rows the loop
            ' is skipped and True is returned.
            For Each rowTypeAppli In ds.Tables(0).Rows
                sSQL = "  INSERT INTO TSC_CptAffect "
                sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
                sSQL = sSQL & " VALUES ("
                sSQL = sSQL & " NextId('TSC_CptAffect'), "
                sSQL = sSQL & rowTypeAppli.Item("Etab_Id") & ", "
                sSQL = sSQL & iCpt4Cj & ", "
                sSQL = sSQL & rowTypeAppli.Item("CptAffect_Application") & " "
                sSQL = sSQL & " )"
                ' The first failed insert stops the loop, and the rows inserted before it remain.
                If Not BDD.ExecuteInsert(sSQL, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Next
            Return True
        End If
    End Function

End Class
