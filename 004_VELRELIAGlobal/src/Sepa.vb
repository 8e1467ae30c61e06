Option Strict Off
Option Explicit On

Imports VELRELIA.Conversion.Convert
Imports System.Windows.Forms

''' <summary>
''' Ensemble de fonctions metiers utilisés pour les paiements SEPA
''' </summary>
Public Class Sepa

    ''' <summary>
    ''' Génération et attribution d'une nouvelle Référence Unique de Mandat
    ''' </summary>
    ''' <param name="HoteSepa_Id">Identifiant interne de la personne à qui attribuer cette nouvelle RUM</param>
    ''' <param name="sRUM">Référence à conserver</param>
    ''' <param name="dtSignature">Date de signature du mandat</param>
    ''' <returns>Booleen de reussite/erreur</returns>
    Public Shared Function AttribuerNouvelleRUM(ByVal HoteSepa_Id As Integer, ByVal sRUM As String, Optional ByVal dtSignature As DateTime = Nothing) As Boolean
        ' --------------------------------------------------------------------------------
        ' Génération et attribution d'une nouvelle Référence Unique de Mandat
        ' --------------------------------------------------------------------------------
		Dim sSql As String

		Try
			' Mise à jour de la RUM et de la date de signature du mandat
			sSql = "  UPDATE TSC_HoteSepa "
			sSql &= " SET "
			sSql &= "   HoteSepa_Rum = " & ToTxtBDD(sRUM)
			' dtSignature = Nothing compares against DateTime.MinValue, which is also the default,
			' so calling without a date writes SQL null. IIf evaluates both branches, so ToDateBDD
			' is still called with MinValue in that case.
			sSql &= " , HoteSepa_DateSignatureMandat = " & IIf(dtSignature = Nothing, "null", ToDateBDD(dtSignature))
			' This method filters on HoteSepa_Id, while every other method here filters on
			' Hote_Id.
			sSql &= " WHERE HoteSepa_Id = " & HoteSepa_Id

			If Not BDD.ExecuteUpdate(sSql, False) Then
				MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				Return False
			Else
				Return True
			End If

		Catch ex As Exception
			MessageBox.Show("Erreur lors de l'attribution de la nouvelle Référence Unique de Mandat (RUM)." & vbCrLf & vbCrLf & "(Détail : " & ex.Message & ")", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End Try

	End Function

    ''' <summary>
    ''' Builds a mandate reference of the form "&lt;creditor
    ''' id&gt;-&lt;Hote_Id&gt;-&lt;yyMMddHHmmss&gt;". For example, ICS "FR12ZZZ123456", host 42 and
    ''' the current time give "FR12ZZZ123456-42-" followed by the 12-digit timestamp, before
    ''' Format_SEPA. Returns Nothing on any failure, so callers must test for it.
    ''' </summary>
    Public Shared Function GenerateRUM(ByVal Hote_Id As Integer) As String
        ' --------------------------------------------------------------------------------
        ' Génération de la Référence Unique de Mandat au format TTTTTTTTTTTTTTTTTTTTTTTTTT
        '  - TTTT : FRXXZZZXXXXXX => Identifiant Créancier
        '      - CC : Code Pays
        '      - XX : Clé Internationale IBAN
        '      - ZZZ: ICS | XXXXXX: RIB de l'établissement en notation numérique
        '           : FRXXZZZXXXXXX => Identifiant Créancier = 18 caractères
        '  - XX : Identification du détenteur du compte (commune au couples Créancier/Débiteur)
        '    XXXXXXXXXX
        '      => Identifiant interne PCA de l'hôte pour les établissements gérés via les tables TSF
        '  - YY : Libre choix de l'établissement contractant
        '    YYYYYYYYYYYY
        '      => YYMMDDHHMMSS à partir de la date et de l'heure du moment
        ' --------------------------------------------------------------------------------
        Dim nSerial As String = ""
        Dim dsIcs As DataSet
        Dim sSql As String

        Try
            ' --------------------------------------------------------------------------------
            ' RECUPERATION DES DONNEES DEPUIS LA BASE
            ' --------------------------------------------------------------------------------
            dsIcs = New DataSet()
            sSql = "  SELECT EtabRib_Ics, EtabRib_Num_Nne "
            sSql &= " FROM TSC_EtabRib "
            sSql &= "   INNER JOIN TSF_Hote USING (Etab_Id) "
            sSql &= " WHERE Hote_Id = " & Hote_Id

            If Not BDD.ExecuteSelect(sSql, "ICS", dsIcs, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            ' --------------------------------------------------------------------------------
            ' ICS ET RIB DISPONIBLES
            ' --------------------------------------------------------------------------------
            If Not IsDBNull(dsIcs.Tables("ICS").Rows(0)("EtabRib_Ics")) AndAlso dsIcs.Tables("ICS").Rows(0)("EtabRib_Ics").ToString.Trim.Length > 0 Then
                ' --------------------------------------------------------------------------------
                ' L'ICS EST DISPONIBLE DANS LA TABLE TSC_ETABRIB
                ' --------------------------------------------------------------------------------
                nSerial = dsIcs.Tables("ICS").Rows(0)("EtabRib_Ics").ToString.Trim
            ElseIf Not IsDBNull(dsIcs.Tables("ICS").Rows(0)("EtabRib_Num_Nne")) AndAlso dsIcs.Tables("ICS").Rows(0)("EtabRib_Num_Nne").ToString.Trim.Length > 0 Then
                ' --------------------------------------------------------------------------------
                ' AUCUN ICS RENSEIGNE (NE DEVRAIT JAMAIS ARRIVER) MAIS UN RIB EST BIEN DISPONIBLE
                ' --------------------------------------------------------------------------------
                nSerial = "FRXXZZZ" & dsIcs.Tables("ICS").Rows(0)("EtabRib_Num_Nne").ToString.Trim
            Else
                ' --------------------------------------------------------------------------------
                ' CAS OU AUCUN ICS NI AUCUN RIB NE SONT RENSEIGNES
                ' --------------------------------------------------------------------------------
                nSerial = "FRXXZZZ000000"
            End If

            ' --------------------------------------------------------------------------------
            ' AJOUT DE L'ID INTERNE DE L'HOTE
            ' --------------------------------------------------------------------------------
            nSerial &= "-" & Hote_Id

            ' --------------------------------------------------------------------------------
            ' AJOUT DU DATETIME (DATE ET HEURE DE LA DERNIERE ATTRIBUTION DE LA RUM)
            ' --------------------------------------------------------------------------------
            nSerial &= "-" & Now.ToString("yyMMddHHmmss")

            ' --------------------------------------------------------------------------------
            ' RETOUR DU SERIAL APRES SUPPRESSION DES ESPACES ET MISE EN MAJUSCULES
            ' --------------------------------------------------------------------------------
            Return Format_SEPA(nSerial.Replace(" ", "").ToUpper)

        Catch ex As Exception
            MessageBox.Show("Erreur lors de la génération de la Référence Unique de Mandat pour l'hôte d'identifiant interne " & Hote_Id, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the mandate reference and signature date for a host. dtDateSignatureMandat comes
    ''' back as Nothing (DateTime.MinValue) when no signature date is stored.
    ''' </summary>
    Public Shared Function GetInfosMandat(ByVal Hote_Id As Integer, ByRef sRUM As String, ByRef dtDateSignatureMandat As DateTime) As Boolean
        ' --------------------------------------------------------------------------------
        ' Lecture en BDD des informations du mandat associé à un hôte TSF
        ' --------------------------------------------------------------------------------
        Dim dsHotes As DataSet
        Dim sSql As String
        Dim sNomPrenom As String = ""

        Try
            ' --------------------------------------------------------------------------------
            ' RECUPERATION DES INFOS
            ' --------------------------------------------------------------------------------
            dsHotes = New DataSet()
            sSql = "  SELECT HoteSepa_Rum, HoteSepa_DateSignatureMandat, Hote_Elenom || ' ' || Hote_Elepre AS NomPrenom "
            sSql &= " FROM TSC_HoteSepa "
            sSql &= "   INNER JOIN TSF_Hote ON TSC_HoteSepa.Hote_Id = TSF_Hote.Hote_Id "
            sSql &= " WHERE TSC_HoteSepa.Hote_Id = " & Hote_Id

            If Not BDD.ExecuteSelect(sSql, "HoteSepa", dsHotes) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' --------------------------------------------------------------------------------
            ' ON RECUPERE ET ON RENVOIE LES INFORMATIONS DISPONIBLES POUR CE RJH
            ' --------------------------------------------------------------------------------
            sNomPrenom = dsHotes.Tables(0).Rows(0)("NomPrenom")
            ' A null HoteSepa_Rum cannot be converted to String and ends in the Catch with the
            ' name-based message. A missing row ends there with the id-based message.
            sRUM = dsHotes.Tables(0).Rows(0)("HoteSepa_Rum")
            If Not IsDBNull(dsHotes.Tables(0).Rows(0)("HoteSepa_DateSignatureMandat")) Then
                dtDateSignatureMandat = dsHotes.Tables(0).Rows(0)("HoteSepa_DateSignatureMandat")
            Else
                dtDateSignatureMandat = Nothing
            End If
            Return True

        Catch ex As Exception
            If sNomPrenom.Length > 0 Then
                MessageBox.Show("Erreur lors de la récupération des informations du mandat de '" & sNomPrenom & "'." & vbNewLine & vbNewLine & "Détail : " & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("Erreur lors de la récupération des informations du mandat de l'hôte id n°" & Hote_Id & vbNewLine & vbNewLine & "Détail : " & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Hands out the next settlement number and the next batch number of the day for a SEPA file,
    ''' then stores each counter plus one. Direct debits (bPrelev True) and transfers keep separate
    ''' day and daily-counter columns, but Sepa_NumReglement is shared by both.
    ''' </summary>
    Public Shared Function GetSepaNumPourXml(ByVal bPrelev As Boolean, ByVal iJour As Integer, ByRef iNumReglement As Integer, ByRef iNumDuJour As Integer) As Boolean
        ' --------------------------------------------------------------------------------
        ' Obtention du numero de reglement unique et du num unique du jour pour chacune des transactions associees au meme lot de transaction SEPA
        ' --------------------------------------------------------------------------------
        Dim dsSepa As DataSet
        Dim sSql As String
        Dim bTransactionOuverte As Boolean = False

        Try
            ' --------------------------------------------------------------------------------
            ' DEBUT DE LA TRANSACTION
            ' --------------------------------------------------------------------------------
            If Not BDD.Open() Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            If Not BDD.BeginTransaction(False) Then
                Dim sErreur As String = BDD.ErrorMessage
                BDD.Close()
                Throw New Exception(sErreur)
            End If

            bTransactionOuverte = True

            ' --------------------------------------------------------------------------------
            ' RECUPERATION DES VALEURS ACTUELLES DES NUMEROS
            ' --------------------------------------------------------------------------------
            dsSepa = New DataSet

            ' The read and the UPDATE run inside one transaction, so each counter value is read
            ' and incremented together.
            If Not BDD.ExecuteSelect("SELECT * FROM ZZZ_Sepa", "ZzzSepa", dsSepa, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            ' --------------------------------------------------------------------------------
            ' INSERSION DES NOUVELLES VALEURS 
            ' --------------------------------------------------------------------------------
            iNumReglement = dsSepa.Tables(0).Rows(0)("Sepa_NumReglement")
            ' The daily counter restarts at 1 when iJour differs from the stored day. For example,
            ' if the stored day is 12 with counter 3, a call with iJour 12 returns 3 and stores 4,
            ' while a call with iJour 13 returns 1 and stores day 13 with counter 2.
            If bPrelev Then ' PRELEV
                If iJour = dsSepa.Tables(0).Rows(0)("Sepa_SDD_Jour") Then
                    iNumDuJour = dsSepa.Tables(0).Rows(0)("Sepa_SDD_NumDuJour")
                Else
                    iNumDuJour = 1
                End If
            Else ' VIREMENT
                If iJour = dsSepa.Tables(0).Rows(0)("Sepa_SCT_Jour") Then
                    iNumDuJour = dsSepa.Tables(0).Rows(0)("Sepa_SCT_NumDuJour")
                Else
                    iNumDuJour = 1
                End If
            End If

            ' --------------------------------------------------------------------------------
            ' DEFINITION DU TYPE DE TRANSACTION A COMMITTER DANS LA TABLE ZZZ_SEPA
            ' --------------------------------------------------------------------------------
            sSql = "  UPDATE ZZZ_Sepa "
            sSql += " SET "
            ' The value returned through iNumReglement is the stored one, and only the incremented
            ' value goes back to the table.
            sSql += "  Sepa_NumReglement = " & iNumReglement + 1
            If bPrelev Then
                sSql += ", Sepa_SDD_Jour = " & iJour
                sSql += ", Sepa_SDD_NumDuJour = " & iNumDuJour + 1
            Else
                sSql += ", Sepa_SCT_Jour = " & iJour
                sSql += ", Sepa_SCT_NumDuJour = " & iNumDuJour + 1
            End If

            If Not BDD.ExecuteUpdate(sSql, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            ' --------------------------------------------------------------------------------
            ' COMMIT DE LA TRANSACTION
            ' --------------------------------------------------------------------------------
            If Not BDD.CommitTransaction(False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            ' The flag is cleared before Close so that a Close failure after a successful commit
            ' does not trigger a rollback.
            bTransactionOuverte = False

            If Not BDD.Close() Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            Return True
        Catch ex As Exception
            ' --------------------------------------------------------------------------------
            ' ON AFFICHE L'ERREUR SQL
            ' --------------------------------------------------------------------------------
            MessageBox.Show("Erreur lors de la récupération des informations de numéro servant à identifier ce lot de transactions." & vbCrLf & vbCrLf & "Détail : " & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Rollback and Close only run when the failure happened after BeginTransaction succeeded
        ' and before the commit.
        If bTransactionOuverte Then
            If Not BDD.RollbackTransaction(False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                BDD.Close()
                Return False
            End If

            If Not BDD.Close() Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' True only when the host's RUM is non-null and not blank after trimming. There is no Try
    ''' here, so a missing TSC_HoteSepa row makes Rows(0) throw to the caller.
    ''' </summary>
    Public Shared Function HasRum(ByVal Hote_Id As Integer) As Boolean
        ' --------------------------------------------------------------------------------
        ' Prédicat de test : La personne possède-t-elle un mandat renseigné ?
        ' --------------------------------------------------------------------------------
        Dim dsHoteSepa As DataSet
        Dim sSql As String
        Dim sRUM As String

        ' --------------------------------------------------------------------------------
        ' RECUPERATION DES DONNEES DE TRAVAIL (SI PRESENTE)
        ' --------------------------------------------------------------------------------
        dsHoteSepa = New DataSet()
        ' COALESCE turns a null RUM into an empty string, so a null RUM yields False rather than
        ' an exception.
        sSql = "  SELECT COALESCE(HoteSepa_Rum, '') AS HoteSepa_Rum "
        sSql &= " FROM TSC_HoteSepa "
        sSql &= " WHERE Hote_Id = " & Hote_Id

        If Not BDD.ExecuteSelect(sSql, "HoteSepa", dsHoteSepa) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' --------------------------------------------------------------------------------
        ' DETERMINATION DE LA POSSESSION (OU NON) D'UNE RUM VALIDE POUR CETTE PERSONNE
        ' --------------------------------------------------------------------------------
        sRUM = dsHoteSepa.Tables(0).Rows(0)("HoteSepa_Rum").ToString.Trim
        Return (dsHoteSepa.Tables(0).Rows(0)("HoteSepa_Rum").ToString.Trim.Length > 0)
    End Function

    ''' <summary>
    ''' Creates the host's SEPA row with only the id columns set, so HasRum is False until a RUM is
    ''' assigned. Passing bWithMessage False suppresses the error box, but the result is still False
    ''' on failure.
    ''' </summary>
    Public Shared Function InsertTscHoteSepa(ByVal Hote_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
        ' --------------------------------------------------------------------------------
        ' Génération des informations nécessaire au SEPA à associer à chacun des hôtes
        ' --------------------------------------------------------------------------------
        Dim sSql As String

        Try
            sSql = " INSERT INTO TSC_HoteSepa "
            sSql &= " (HoteSepa_Id, Hote_Id)"
            sSql &= " VALUES ("
            ' The new HoteSepa_Id comes from the database-side NextId function, evaluated inside
            ' the INSERT itself.
            sSql &= " NextId('TSC_HoteSepa'), "
            sSql &= Hote_Id & " "
            sSql &= ")"

            If Not BDD.ExecuteInsert(sSql, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            Return True

        Catch ex As Exception
            If bWithMessage Then
                MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertTscHoteSepa)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Both values are coalesced to an empty string and trimmed before comparing. Both empty gives
    ''' False. A RUM with no previous RUM (first debit, FRST) gives True. After UpdatePrevious has
    ''' copied the RUM, the two are equal (RCUR) and the result is False.
    ''' </summary>
    Public Shared Function IsRumDifferenteDePreviousRum(ByVal Hote_Id As Integer) As Boolean
        ' --------------------------------------------------------------------------------
        ' Prédicat de test : La RUM actuelle est-elle différente de la PreviousRum (mandat FRST / RCUR) ?
        ' --------------------------------------------------------------------------------
        Dim dsHoteSepa As DataSet
        Dim sSql As String
        Dim sRUM As String
        Dim sPreviousRUM As String

        ' --------------------------------------------------------------------------------
        ' RECUPERATION DES DONNEES DE TRAVAIL (SI PRESENTE)
        ' --------------------------------------------------------------------------------
        dsHoteSepa = New DataSet()
        sSql = "  SELECT COALESCE(HoteSepa_Rum, '') AS HoteSepa_Rum, COALESCE(HoteSepa_PreviousRum, '') AS HoteSepa_PreviousRum  "
        sSql &= " FROM TSC_HoteSepa "
        sSql &= " WHERE Hote_Id = " & Hote_Id

        If Not BDD.ExecuteSelect(sSql, "HoteSepa", dsHoteSepa) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' --------------------------------------------------------------------------------
        ' DETERMINATION DE LA POSSESSION (OU NON) D'UNE RUM VALIDE POUR CETTE PERSONNE
        ' --------------------------------------------------------------------------------
        sRUM = dsHoteSepa.Tables(0).Rows(0)("HoteSepa_Rum").ToString.Trim
        sPreviousRUM = dsHoteSepa.Tables(0).Rows(0)("HoteSepa_PreviousRum").ToString.Trim

        ' Any other difference, such as a newly assigned RUM, also gives True.
        Return (sRUM <> sPreviousRUM)
    End Function

    ''' <summary>
    ''' Clears only the Previous columns. The RUM and signature date are kept, so
    ''' IsRumDifferenteDePreviousRum returns True again for a host that still has a RUM.
    ''' </summary>
    Public Shared Function RepasserEnFRST(ByVal Hote_Id As Integer) As Boolean
        ' --------------------------------------------------------------------------------
        ' Repassage du mandat de l'hôte spécifié à un statut FRST
        ' Repassage de toutes les valeurs Previous à Nothing pour éviter
        ' toute variation "interne" ultérieure (ex : changement du RIB)
        ' --------------------------------------------------------------------------------
        Dim sSql As String

        Try
            ' --------------------------------------------------------------------------------
            ' REMISE A ZERO DES INFORMATIONS PREVIOUS = FRST
            ' --------------------------------------------------------------------------------
            sSql = "  UPDATE TSC_HoteSepa "
            sSql &= " SET "
            ' The creditor name and ICS Previous columns are cleared here too, although
            ' UpdatePrevious only sets the RUM, IBAN and BIC ones.
            sSql &= "   HoteSepa_PreviousRum = Null "
            sSql &= " , HoteSepa_PreviousIntituleCreancier = Null "
            sSql &= " , HoteSepa_PreviousIcs = Null "
            sSql &= " , HoteSepa_PreviousIbanDebiteur = Null "
            sSql &= " , HoteSepa_PreviousBicDebiteur = Null "
            sSql &= " WHERE Hote_Id = " & Hote_Id

            If Not BDD.ExecuteUpdate(sSql) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("Erreur lors du repassage du mandat en FRST." & vbCrLf & vbCrLf & "(Détail : " & ex.Message & ")", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the RUM, the signature date and every Previous column, but keeps the row. Afterwards
    ''' HasRum returns False and GetInfosMandat fails on the null RUM.
    ''' </summary>
    Public Shared Function SupprimerRUM(ByVal Hote_Id As Integer) As Boolean
        ' --------------------------------------------------------------------------------
        ' Suppression de la RUM interne à la BDD PCA
        ' --------------------------------------------------------------------------------
        Dim sSql As String

        Try
            ' --------------------------------------------------------------------------------
            ' REMISE A ZERO DES INFORMATIONS PREVIOUS = FRST
            ' --------------------------------------------------------------------------------
            sSql = "  UPDATE TSC_HoteSepa "
            sSql &= " SET "
            sSql &= "   HoteSepa_Rum = Null "
            sSql &= " , HoteSepa_DateSignatureMandat = Null "
            sSql &= " , HoteSepa_PreviousRum = Null "
            sSql &= " , HoteSepa_PreviousIntituleCreancier = Null "
            sSql &= " , HoteSepa_PreviousIcs = Null "
            sSql &= " , HoteSepa_PreviousIbanDebiteur = Null "
            sSql &= " , HoteSepa_PreviousBicDebiteur = Null "
            sSql &= " WHERE Hote_Id = " & Hote_Id

            If Not BDD.ExecuteUpdate(sSql) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("Erreur lors de la suppression de l'éventuel mandat de prélèvement." & vbCrLf & vbCrLf & "(Détail : " & ex.Message & ")", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Records what a debit file used for this host. rowDiskTG must contain the Hote_Id,
    ''' HoteRib_Iban and HoteRib_Bic columns.
    ''' </summary>
    Public Shared Function UpdatePrevious(ByVal rowDiskTG As DataRow) As Boolean
        ' --------------------------------------------------------------------------------
        ' Mise à jour en BDD des informations utilisées pour la paiement via le disk (TG)
        ' --------------------------------------------------------------------------------
        Dim sSql As String

        Try
            ' --------------------------------------------------------------------------------
            ' MISE A JOUR DES DONNEES SEPA DE L'HOTE A PARTIR DE CELLES DU DISK
            ' --------------------------------------------------------------------------------
            sSql = "  UPDATE TSC_HoteSepa "
            sSql &= " SET "
            ' PreviousRum is copied inside the database from the RUM stored at the time of the
            ' UPDATE, not from rowDiskTG. This is what makes IsRumDifferenteDePreviousRum return
            ' False on the next run.
            sSql &= "   HoteSepa_PreviousRum = HoteSepa_Rum "
            sSql &= " , HoteSepa_PreviousIbanDebiteur = " & VELRELIA.Conversion.Convert.ToTxtBDD(rowDiskTG("HoteRib_Iban"))
            sSql &= " , HoteSepa_PreviousBicDebiteur = " & VELRELIA.Conversion.Convert.ToTxtBDD(rowDiskTG("HoteRib_Bic"))
            sSql &= " WHERE Hote_Id = " & rowDiskTG("Hote_Id")

            If Not BDD.ExecuteUpdate(sSql, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Return True

        Catch ex As Exception
            MessageBox.Show("Erreur lors de la mise à jour des informations utilisées pour le prélèvement d'une personne." & vbCrLf & vbCrLf & "(Détail : " & ex.Message & ")", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

End Class
