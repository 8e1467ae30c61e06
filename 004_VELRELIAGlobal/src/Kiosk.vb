' Records kiosk payments in KSK_Transaction, finds model-specific kiosk images and videos, and
' manages the same-day replacement tickets kept in TSF_CarteRemplace. A payment is first inserted
' through SauverTransactionMonnayeur or SauverTransactionCB. Both pass into SauverTransaction,
' which does the work inside one database transaction. MajTransaction and MajTransactionCB later
' patch whichever row is newest for this kiosk's IP within a short time window, so they only reach
' a row inserted in the last half hour. The nested TicketRemplace class reserves a ticket number
' when constructed; GetDataToPrint then writes the replacement row, optionally books a surcharge,
' and returns the printer fields. All SQL is built as text and run through BDD, and each method
' shows, throws or stores its errors in its own way.
Imports System.IO
Imports System.Text.RegularExpressions
Imports VELRELIA.Ressources
Imports VELRELIA.Conversion
Imports VELRELIA.Conversion.Convert

''' <summary>
''' Every member of the outer class is Shared, so callers use it without creating an instance; the
''' nested TicketRemplace class is the only part that holds per-object state.
''' </summary>
Public Class Kiosk

#Region "Public Enum"
    ''' <summary>
    ''' The integer value of each member is written directly into Transaction_MoyPaiement.
    ''' SauverTransaction fills the card-reference columns only for CB and treats every other value
    ''' as a coin-machine payment, so Espece would take the coin-machine column layout if passed
    ''' there.
    ''' </summary>
    Public Enum MoyenPaiement
        Monnayeur = 0
        CB = 1
        Espece = 5 ' account class of cash (Data.GetMntEncaissAttente/GetMntPrelevAttente)
    End Enum
#End Region

#Region "Public functions"
    ''' <summary>
    ''' Returns Nothing both when no matching file exists and when loading fails, so callers cannot
    ''' tell a missing file from a corrupt one. Image.FromFile keeps the file open until the
    ''' returned image is disposed.
    ''' </summary>
    Public Shared Function GetImageKiosk(ByVal FileName As String) As Image
        Try

            ' The True flag asks for the image lookup; the name is prefixed with the configured
            ' model tag before the file is looked up.
            Dim sPath As String = GetPathImageVideo(True, FileName)

            If sPath = "" Then Return Nothing

            Return Image.FromFile(sPath)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same folder and model-prefix resolution as GetImageKiosk, but returns the path
    ''' instead of loading it. An empty string means the file does not exist or configuration is
    ''' missing.
    ''' </summary>
    Public Shared Function GetPathVideoKiosk(ByVal FileName As String) As String
        Return GetPathImageVideo(False, FileName)
    End Function

    ' Sauvegarder la transaction du Monnayeur
    Public Shared Function SauverTransactionMonnayeur(ByVal _Borne As Integer, _
                                                      ByVal _DateHeure As Date, _
                                                      ByVal _TransactionOk As Boolean, _
                                                      ByVal _Montant As Integer, _
                                                      ByVal _MontantARendre As Integer, _
                                                      ByVal _Hote_Id As Integer, _
                                                      ByVal _Jet_Id As Integer, _
                                                      ByVal _TypeTransaction As Journal.TypeEncaiss, _
                                                      ByVal _Detail As String, _
                                                      ByVal _MonnayeurMontantInsere As Integer, _
                                                      ByVal _MonnayeurMontantRendu As Integer) As Integer
        ' Fixes the payment mode to Monnayeur and passes -1 for the three card references, so the
        ' insert writes Null into those columns and keeps the two coin amounts. The result is the
        ' new Transaction_Id, 0 if the connection or transaction could not start, or -1 on any
        ' later failure.
        Return SauverTransaction(_Borne, _
                                 _DateHeure, _
                                 _TransactionOk, _
                                 _Montant, _
                                 _MontantARendre, _
                                 _Hote_Id, _
                                 _Jet_Id, _
                                 MoyenPaiement.Monnayeur, _
                                 _TypeTransaction, _
                                 _Detail, _
                                 -1, _
                                 -1, _
                                 -1, _
                                 _MonnayeurMontantInsere, _
                                 _MonnayeurMontantRendu)
    End Function


    ' Sauvegarder la transaction CB
    Public Shared Function SauverTransactionCB(ByVal _Borne As Integer, _
                                               ByVal _DateHeure As Date, _
                                               ByVal _TransactionOk As Boolean, _
                                               ByVal _Montant As Integer, _
                                               ByVal _MontantARendre As Integer, _
                                               ByVal _Hote_Id As Integer, _
                                               ByVal _Jet_Id As Integer, _
                                               ByVal _TypeTransaction As Journal.TypeEncaiss, _
                                               ByVal _Detail As String, _
                                               Optional ByVal _CBNumTransaction As Integer = -1, _
                                               Optional ByVal _CBNumRemise As Integer = -1, _
                                               Optional ByVal _CBNumAutorisation As Integer = -1) As Integer

        ' Fixes the payment mode to CB and passes -1 for both coin amounts. The card references
        ' default to -1, which SauverTransaction stores as Null; a 0 passed here is stored as 0,
        ' because only -1 is mapped to Null on insert.
        Return SauverTransaction(_Borne, _
                                 _DateHeure, _
                                 _TransactionOk, _
                                 _Montant, _
                                 _MontantARendre, _
                                 _Hote_Id, _
                                 _Jet_Id, _
                                 MoyenPaiement.CB, _
                                 _TypeTransaction, _
                                 _Detail, _
                                 _CBNumTransaction, _
                                 _CBNumRemise, _
                                 _CBNumAutorisation, _
                                 -1, _
                                 -1)
    End Function


    ' Mettre à jour la derniere transaction effectuée dans la journée du Monnayeur
    Public Shared Function MajTransaction(Optional ByVal _sTransactionOk As String = "PAS TOUCHER", _
                                          Optional ByVal _Montant As Integer = -1, _
                                          Optional ByVal _MontantARendre As Integer = -1, _
                                          Optional ByVal _Hote_Id As Integer = -1, _
                                          Optional ByVal _Jet_Id As Integer = -1, _
                                          Optional ByVal _Detail As String = "PAS TOUCHER", _
                                          Optional ByVal _MonnayeurMontantInsere As Integer = -1, _
                                          Optional ByVal _MonnayeurMontantRendu As Integer = -1) As Boolean
        ' "PAS TOUCHER" and -1 are sentinels meaning "leave this column unchanged". Only the
        ' arguments that differ from them end up in the SET list.
        Dim sTxtRequete As String
        ' One DataSet serves both lookups; each query fills its own named table, so reading
        ' "Jet_Cj" is unaffected by the earlier "Hote_NomPrenom" table.
        Dim ds As New DataSet
        Dim nHote_NomPrenom As String = ""
        Dim nJet_Cj As Integer = 0

        ' Récupérer le Nom/Prénom Code Comptable de l'hote 
        If _Hote_Id > 0 Then
            ' Builds the display name as last name, space, first name, plus " (Carte n)" when
            ' Hote_Carte is positive. For example, card 1234 gives "<nom> <prénom> (Carte 1234)";
            ' a card of 0 or below adds nothing.
            sTxtRequete = "  SELECT Hote_Elenom || ' ' || Hote_Elepre || (CASE Hote_Carte > 0 WHEN True THEN ' (Carte ' || Hote_Carte || ')' ELSE '' END) AS Hote_NomPrenom "
            sTxtRequete &= " FROM TSF_Hote "
            sTxtRequete &= " WHERE Hote_Id = " & _Hote_Id

            If Not BDD.ExecuteSelect(sTxtRequete, "Hote_NomPrenom", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' On a failed lookup the update still goes ahead, storing this marker text as the
                ' name instead of aborting.
                nHote_NomPrenom = "ERREUR DE RECHERCHE DU NOM"
            Else
                ' If the host id matches no row, the name stays empty and is still written,
                ' because the SET clause depends on _Hote_Id > 0 and not on the lookup result.
                If ds.Tables("Hote_NomPrenom").Rows.Count > 0 Then
                    nHote_NomPrenom = ds.Tables("Hote_NomPrenom").Rows(0).Item("Hote_NomPrenom")
                End If
            End If
        End If

        ' Récupérer le code comptable du lieu fréquencé si le jeux existe
        If _Jet_Id > 0 Then
            sTxtRequete = "  SELECT Jet_Cj "
            sTxtRequete &= " FROM TSF_Jet "
            sTxtRequete &= " WHERE Jet_Id = " & _Jet_Id

            If Not BDD.ExecuteSelect(sTxtRequete, "Jet_Cj", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The string "-1" is converted implicitly to the Integer -1, so a failed lookup
                ' writes Jet_Cj = -1; a missing row leaves the initial 0.
                nJet_Cj = "-1"
            Else
                If ds.Tables("Jet_Cj").Rows.Count > 0 Then
                    nJet_Cj = ds.Tables("Jet_Cj").Rows(0).Item("Jet_Cj")
                End If
            End If
        End If

        Dim sTxt As String = ""
        If _Hote_Id > 0 Then
            sTxt &= "                     Hote_NomPrenom                 = " & ToTxtBDD(nHote_NomPrenom) & ","
        End If
        If _Jet_Id > 0 Then
            sTxt &= "                      Jet_Cj                         = " & nJet_Cj & ","
        End If
        If _Montant <> -1 Then
            sTxt &= "                   Transaction_Montant            = " & _Montant & ","
        End If
        If _sTransactionOk <> "PAS TOUCHER" Then
            ' Any case of "true" stores True; every other text except the sentinel stores False.
            ' For example, "TRUE" gives True and "1" gives False.
            sTxt &= " Transaction_Ok                 = " & (_sTransactionOk.ToLower = "true") & ","
        End If
        If _MontantARendre <> -1 Then
            sTxt &= "            Transaction_MontantARendre     = " & _MontantARendre & ","
        End If
        If _Detail <> "PAS TOUCHER" Then
            ' Keeps at most the first 100 characters, so a 130-character detail is cut to 100
            ' before quoting.
            sTxt &= "         Transaction_Detail             = " & _
                    ToTxtBDD(_Detail.Substring(0, Math.Min(100, _Detail.Length))) & ","
        End If
        If _MonnayeurMontantInsere <> -1 Then
            ' -1 skips the column, while 0 or any other non-positive value explicitly clears it to
            ' Null. For example, -5 writes Null and 250 writes 250.
            sTxt &= "    Transaction_MonnayeurMntInsere = " & _
                    IIf(_MonnayeurMontantInsere <= 0, "Null", _MonnayeurMontantInsere) & ","
        End If
        If _MonnayeurMontantRendu <> -1 Then
            sTxt &= "     Transaction_MonnayeurMntRendu  = " & _
                    IIf(_MonnayeurMontantRendu <= 0, "Null", _MonnayeurMontantRendu) & ","
        End If

        ' Ne lancer la requete qui si elle contient des champs à mettre à jour
        If sTxt.Length = 0 Then Return True
        ' Drops the trailing comma that every fragment appends. For example, "A = 1,B = 2,"
        ' becomes "A = 1,B = 2", which keeps the SET list valid.
        sTxt = sTxt.Substring(0, sTxt.Length - 1)

        sTxtRequete = "  UPDATE KSK_Transaction "
        sTxtRequete &= " SET "
        sTxtRequete &= sTxt
        ' Targets only the highest Transaction_Id from this kiosk's IP dated between 30 minutes
        ' ago and 5 minutes ahead; at 10:00 that is 09:30 to 10:05. Older rows or rows from other
        ' kiosks are never touched.
        sTxtRequete &= " WHERE Transaction_Id = (SELECT MAX(Transaction_Id) "
        sTxtRequete &= "                         FROM KSK_Transaction "
        sTxtRequete &= "                         WHERE Transaction_IP_Kiosk = " & ToTxtBDD(Environnement.Environnement.GetIpAdresse)
        sTxtRequete &= "                           AND Transaction_Date_Heure BETWEEN " & ToDateBDD(Date.Now.AddMinutes(-30))
        sTxtRequete &= "                           AND " & ToDateBDD(Date.Now.AddMinutes(5))
        sTxtRequete &= "                        ) "

        ' Uses BDD's standalone update, without the transaction-scoped False argument that
        ' SauverTransaction passes, so each call stands on its own.
        If Not BDD.ExecuteUpdate(sTxtRequete) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ' Mettre à jour la derniere transaction CB effectuée dans la journée
    Public Shared Function MajTransactionCB(Optional ByVal _sTransactionOk As String = "PAS TOUCHER", _
                                            Optional ByVal _Montant As Integer = -1, _
                                            Optional ByVal _MontantARendre As Integer = -1, _
                                            Optional ByVal _Hote_Id As Integer = -1, _
                                            Optional ByVal _Jet_Id As Integer = -1, _
                                            Optional ByVal _Detail As String = "PAS TOUCHER", _
                                            Optional ByVal _CBNumTransaction As Integer = -1, _
                                            Optional ByVal _CBNumRemise As Integer = -1, _
                                            Optional ByVal _CBNumAutorisation As Integer = -1) As Boolean
        ' Mirrors MajTransaction step for step, except that the last three optional arguments
        ' update the card references instead of the coin amounts; the same sentinels mean
        ' "unchanged".
        Dim sTxtRequete As String
        Dim ds As New DataSet
        Dim nHote_NomPrenom As String = ""
        Dim nJet_Cj As Integer = 0

        ' Récupérer le Nom/Prénom Code Comptable de l'hote 
        If _Hote_Id > 0 Then
            ' Same name format as the other lookups: name, first name, and " (Carte n)" when the
            ' card number is positive.
            sTxtRequete = "  SELECT Hote_Elenom || ' ' || Hote_Elepre || (CASE Hote_Carte > 0 WHEN True THEN ' (Carte ' || Hote_Carte || ')' ELSE '' END) AS Hote_NomPrenom "
            sTxtRequete &= " FROM TSF_Hote "
            sTxtRequete &= " WHERE Hote_Id = " & _Hote_Id

            If Not BDD.ExecuteSelect(sTxtRequete, "Hote_NomPrenom", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' A failed lookup stores this marker text as the name and the update continues.
                nHote_NomPrenom = "ERREUR DE RECHERCHE DU NOM"
            Else
                If ds.Tables("Hote_NomPrenom").Rows.Count > 0 Then
                    nHote_NomPrenom = ds.Tables("Hote_NomPrenom").Rows(0).Item("Hote_NomPrenom")
                End If
            End If
        End If

        ' Récupérer le code comptable du lieu fréquencé si le jeux existe
        If _Jet_Id > 0 Then
            sTxtRequete = "  SELECT Jet_Cj "
            sTxtRequete &= " FROM TSF_Jet "
            sTxtRequete &= " WHERE Jet_Id = " & _Jet_Id

            If Not BDD.ExecuteSelect(sTxtRequete, "Jet_Cj", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The text "-1" becomes the Integer -1 through implicit conversion, so a failed
                ' lookup writes Jet_Cj = -1.
                nJet_Cj = "-1"
            Else
                If ds.Tables("Jet_Cj").Rows.Count > 0 Then
                    nJet_Cj = ds.Tables("Jet_Cj").Rows(0).Item("Jet_Cj")
                End If
            End If
        End If

        Dim sTxt As String = ""
        If _Hote_Id > 0 Then
            sTxt &= "                     Hote_NomPrenom                 = " & ToTxtBDD(nHote_NomPrenom) & ","
        End If
        If _Jet_Id > 0 Then
            sTxt &= "                      Jet_Cj                         = " & nJet_Cj & ","
        End If
        If _Montant <> -1 Then
            sTxt &= "                   Transaction_Montant            = " & _Montant & ","
        End If
        If _sTransactionOk <> "PAS TOUCHER" Then
            ' Only a case-insensitive "true" stores True; any other non-sentinel text stores
            ' False.
            sTxt &= " Transaction_Ok                 = " & (_sTransactionOk.ToLower = "true") & ","
        End If
        If _MontantARendre <> -1 Then
            sTxt &= "            Transaction_MontantARendre     = " & _MontantARendre & ","
        End If
        If _Detail <> "PAS TOUCHER" Then
            ' Limits the detail to its first 100 characters before it is quoted into the SQL.
            sTxt &= "         Transaction_Detail             = " & _
                    ToTxtBDD(_Detail.Substring(0, Math.Min(100, _Detail.Length))) & ","
        End If
        If _CBNumTransaction <> -1 Then
            ' -1 leaves the column alone, while 0 or any other non-positive value writes Null.
            ' This differs from the insert, which maps only -1 to Null.
            sTxt &= "          Transaction_CBNumTransaction   = " & _
                    IIf(_CBNumTransaction <= 0, "Null", _CBNumTransaction) & ","
        End If
        If _CBNumRemise <> -1 Then
            sTxt &= "               Transaction_CBNumRemise        = " & _
                    IIf(_CBNumRemise <= 0, "Null", _CBNumRemise) & ","
        End If
        If _CBNumAutorisation <> -1 Then
            sTxt &= "         Transaction_CBNumAutorisation  = " & _
                    IIf(_CBNumAutorisation <= 0, "Null", _CBNumAutorisation) & ","
        End If

        ' Ne lancer la requete qui si elle contient des champs à mettre à jour
        If sTxt.Length = 0 Then Return True
        ' Removes the comma left after the last assignment so the SET list ends cleanly.
        sTxt = sTxt.Substring(0, sTxt.Length - 1)

        sTxtRequete = "  UPDATE KSK_Transaction "
        sTxtRequete &= " SET "
        sTxtRequete &= sTxt
        ' The row is the newest one for this kiosk's IP with a date from 30 minutes ago to 5
        ' minutes ahead; a card update sent later than that reaches no row.
        sTxtRequete &= " WHERE Transaction_Id = (SELECT MAX(Transaction_Id) "
        sTxtRequete &= "                         FROM KSK_Transaction"
        sTxtRequete &= "                         WHERE Transaction_IP_Kiosk = " & ToTxtBDD(Environnement.Environnement.GetIpAdresse)
        sTxtRequete &= "                           AND Transaction_Date_Heure BETWEEN " & ToDateBDD(Date.Now.AddMinutes(-30))
        sTxtRequete &= "                           AND " & ToDateBDD(Date.Now.AddMinutes(5))
        sTxtRequete &= "                         ) "

        If Not BDD.ExecuteUpdate(sTxtRequete) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Returns a full path only when configuration is loaded and the file exists; every other
    ''' outcome, including an exception, gives an empty string.
    ''' </summary>
    Private Shared Function GetPathImageVideo(ByVal bImage As Boolean, _
                                              ByVal FileName As String) As String
        Try

            If Not ConfigIPK Is Nothing Then
                ' The prefix starts from the configured model, with "rouge" as the default when
                ' the key is absent.
                Dim sModelIPK As String = ConfigIPK.Value("sKSKModel", "rouge")
                If ConfigIPK.Value("bKSKCarteBancaire", False) Then
                    ' With the card reader enabled and its model set to "CAD30_V2" (also the
                    ' default), "2" is appended to the model. For example, "rouge" becomes
                    ' "rouge2_", so "logo.png" resolves to
                    ' AppDir\Ressources\Kiosk\rouge2_logo.png.
                    If ConfigIPK.Value("sKSKCBModel", "CAD30_V2") = "CAD30_V2" Then
                        sModelIPK &= "2"
                    End If
                End If
                ' The underscore always separates the model tag from the requested file name, even
                ' when the "2" suffix is not added.
                sModelIPK &= "_"

                Dim sFilePath As String

                If bImage Then
                    sFilePath = AppDir & "\Ressources\Kiosk\" & sModelIPK & FileName
                Else
                    sFilePath = AppDir & "\Ressources\Kiosk\" & sModelIPK & FileName
                End If

                ' Only an existing file is returned; a missing one falls through to the empty
                ' result below.
                If File.Exists(sFilePath) Then Return sFilePath

            End If

            Return ""

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function SauverTransaction(ByVal _Borne As Integer, _
                                              ByVal _DateHeure As Date, _
                                              ByVal _TransactionOk As Boolean, _
                                              ByVal _Montant As Integer, _
                                              ByVal _MontantARendre As Integer, _
                                              ByVal _Hote_Id As Integer, _
                                              ByVal _Jet_Id As Integer, _
                                              ByVal _MoyenPaiement As MoyenPaiement, _
                                              ByVal _TypeTransaction As Journal.TypeEncaiss, _
                                              ByVal _Detail As String, _
                                              ByVal _CBNumTransaction As Integer, _
                                              ByVal _CBNumRemise As Integer, _
                                              ByVal _CBNumAutorisation As Integer, _
                                              ByVal _MonnayeurMontantInsere As Integer, _
                                              ByVal _MonnayeurMontantRendu As Integer) As Integer

        ' The result is Id (from NextId) on success, 0 when the connection or transaction cannot
        ' start, and -1 for every later failure, so callers can tell the two failure stages apart.
        Dim sTxtRequete As String
        Dim ds As DataSet
        Dim Id As Integer = 0

        ' Ouvrir la connection à la Base de données
        If Not BDD.Open() Then
            ' Nothing has been opened yet, so the method returns at once without rollback or
            ' close.
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        ' Démarrer la transaction
        If Not BDD.BeginTransaction() Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The connection is open but no transaction exists, so only Close is needed before
            ' returning 0.
            BDD.Close()
            Return 0
        End If

        ' Récupérer le prochain identifiant de la table KSK_Transaction
        ds = New DataSet
        ' NextId reserves the identifier inside the transaction. On failure the empty Then branch
        ' skips all the work, and control falls to the rollback below, which returns -1.
        If Not BDD.ExecuteStoredProcedure("SELECT NextId('KSK_Transaction')", ds, False) Then
        Else
            ' The single value from the first row and column becomes the primary key used in the
            ' INSERT and the value returned on success.
            Id = ds.Tables(0).Rows(0).Item(0)

            Dim nUserCJ As Integer = 0
            Dim nHote_NomPrenom As String = ""

            ' Récupérer le Nom/Prénom Code Comptable de l'hote 
            Dim dsNomPrenomCC As New DataSet
            If _Hote_Id > 0 Then
                sTxtRequete = "  SELECT Hote_Elenom || ' ' || Hote_Elepre || (CASE Hote_Carte > 0 WHEN True THEN ' (Carte ' || Hote_Carte || ')' ELSE '' END) AS Hote_NomPrenom "
                sTxtRequete &= " FROM TSF_Hote "
                sTxtRequete &= " WHERE Hote_Id = " & _Hote_Id

                ' The lookups run between BeginTransaction and Commit and pass the extra False
                ' argument, as the insert, commit and rollback calls do.
                If Not BDD.ExecuteSelect(sTxtRequete, "Hote_NomPrenom", dsNomPrenomCC, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' A failed name lookup does not cancel the insert; this marker text is stored
                    ' as the host name.
                    nHote_NomPrenom = "ERREUR DE RECHERCHE DU NOM"
                Else
                    If dsNomPrenomCC.Tables("Hote_NomPrenom").Rows.Count > 0 Then
                        nHote_NomPrenom = dsNomPrenomCC.Tables("Hote_NomPrenom").Rows(0).Item("Hote_NomPrenom")
                    End If
                End If
            End If

            ' Récupérer le code comptable du lieu fréquencé si le jeux existe
            If _Jet_Id > 0 Then
                sTxtRequete = "  SELECT Jet_Cj "
                sTxtRequete &= " FROM TSF_Jet "
                sTxtRequete &= " WHERE Jet_Id = " & _Jet_Id

                If Not BDD.ExecuteSelect(sTxtRequete, "Jet_Cj", dsNomPrenomCC, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' The text "-1" converts implicitly to the Integer -1, so a failed Jet lookup
                    ' stores -1 in Jet_Cj while the insert continues.
                    nUserCJ = "-1"
                Else
                    If dsNomPrenomCC.Tables("Jet_Cj").Rows.Count > 0 Then
                        nUserCJ = dsNomPrenomCC.Tables("Jet_Cj").Rows(0).Item("Jet_Cj")
                    End If
                End If
            End If

            ' Inserer les données dans la table KSK_Transaction
            sTxtRequete = "INSERT INTO KSK_Transaction "
            sTxtRequete &= "(Transaction_Id, Hote_NomPrenom, Jet_Cj, Transaction_Borne, Transaction_IP_Kiosk, Transaction_Date_Heure, Transaction_MoyPaiement, Transaction_Type, Transaction_Montant, Transaction_Ok, Transaction_MontantARendre, Transaction_Detail, Transaction_CBNumTransaction, Transaction_CBNumRemise, Transaction_CBNumAutorisation, Transaction_MonnayeurMntInsere, Transaction_MonnayeurMntRendu) "
            sTxtRequete &= "VALUES ("
            sTxtRequete &= Id & ", "
            ' Host name and Jet_Cj are Null when their ids are 0 or negative. A positive id whose
            ' row was not found stores an empty name or 0.
            sTxtRequete &= IIf(_Hote_Id <= 0, "Null", ToTxtBDD(nHote_NomPrenom)) & ", "
            sTxtRequete &= IIf(_Jet_Id <= 0, "Null", nUserCJ) & ", "
            ' A kiosk number of 0 or below is stored as Null.
            sTxtRequete &= IIf(_Borne <= 0, "Null", _Borne) & ", "
            ' The kiosk IP is stored here and is what MajTransaction and MajTransactionCB later
            ' match on to find this row.
            sTxtRequete &= ToTxtBDD(Environnement.Environnement.GetIpAdresse) & ", "
            sTxtRequete &= ToDateBDD(_DateHeure.ToString) & ", "
            ' The enum and the Boolean are concatenated as their integer value and their
            ' "True"/"False" text.
            sTxtRequete &= _MoyenPaiement & ", "
            sTxtRequete &= _TypeTransaction & ", "
            sTxtRequete &= _Montant & ", "
            sTxtRequete &= _TransactionOk & ", "
            ' A change amount of 0 or below is stored as Null, so a transaction with no change has
            ' Null rather than 0.
            sTxtRequete &= IIf(_MontantARendre <= 0, "Null", _MontantARendre) & ","
            ' Limits Detail to its first 100 characters; a shorter string is kept whole.
            sTxtRequete &= ToTxtBDD(_Detail.Substring(0, Math.Min(100, _Detail.Length))) & ", "

            ' Card payments fill the three card-reference columns and null the coin amounts; every
            ' other mode nulls the card references and keeps the coin amounts.
            If _MoyenPaiement = MoyenPaiement.CB Then
                ' Only -1 maps to Null here, so an explicit 0 is stored as 0.
                sTxtRequete &= IIf(_CBNumTransaction = -1, "Null", _CBNumTransaction) & ", "
                sTxtRequete &= IIf(_CBNumRemise = -1, "Null", _CBNumRemise) & ", "
                sTxtRequete &= IIf(_CBNumAutorisation = -1, "Null", _CBNumAutorisation) & ", "
                sTxtRequete &= "Null, "
                sTxtRequete &= "Null) "
            Else
                sTxtRequete &= "Null, "
                sTxtRequete &= "Null, "
                sTxtRequete &= "Null, "
                ' Coin amounts of 0 or below are stored as Null. For example, an inserted amount
                ' of 0 and a returned amount of 150 give Null and 150.
                sTxtRequete &= IIf(_MonnayeurMontantInsere <= 0, "Null", _MonnayeurMontantInsere) & ", "
                sTxtRequete &= IIf(_MonnayeurMontantRendu <= 0, "Null", _MonnayeurMontantRendu) & ") "
            End If


            ' A failed insert or commit falls through to the rollback below and returns -1.
            If Not BDD.ExecuteInsert(sTxtRequete, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else

                ' Valider la transaction
                If Not BDD.CommitTransaction(False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Else

                    ' Close the database connection
                    If Not BDD.Close() Then
                        ' A close failure after a successful commit is shown but does not change
                        ' the result: the committed Id is still returned.
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    Return Id ' Reussite
                End If
            End If
        End If

        ' Annuler la transaction
        If Not BDD.RollbackTransaction(False) Then
            ' When rollback fails, the connection is still closed before returning -1.
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            BDD.Close()
            Return -1
        End If

        ' Close the database connection
        If Not BDD.Close() Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        ' Reached after a successful rollback and close; the NextId, insert or commit step had
        ' failed.
        Return -1   ' Echec 

    End Function
#End Region

#Region "Ticket Remplacé"
    ''' <summary>
    ''' Represents one host's replacement ticket for the current day. It holds the reserved ticket
    ''' number, the host id, and a previously found ticket number that GetDataToPrint can reuse
    ''' instead of writing a new row.
    ''' </summary>
    Public Class TicketRemplace

#Region "Membres privés"
        ''' <summary>
        ''' Set by the constructor when no ticket number is available and by GetDataToPrint when it
        ''' fails; read through ErrorMessage.
        ''' </summary>
        Private _ErrorMessage As String = ""
        ''' <summary>
        ''' Ticket number reserved at construction. GetDataToPrint replaces it with _NumTicketExist
        ''' when reusing an existing ticket.
        ''' </summary>
        Private _NumTicket As Integer = 0
        ''' <summary>
        ''' Filters GetTicketsRemplace when positive and identifies the host for CreateCarteRemplace
        ''' and GetDataToPrint.
        ''' </summary>
        Private _HoteId As Integer = 0
        ''' <summary>
        ''' Filled by the instance IsTicketExists, which passes this field ByRef, or through the
        ''' NumTicketExist property.
        ''' </summary>
        Private _NumTicketExist As Integer = 0
#End Region

#Region "Constructeurs"
        ''' <summary>
        ''' Leaves the host id and ticket number at 0, which suits listing through
        ''' GetTicketsRemplace with no host filter.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' GetNextNumTJ2 returning 0 means no ticket is available. The host id is still stored, but
        ''' the message set here tells callers not to print.
        ''' </summary>
        Public Sub New(ByVal hoteId As Integer)
            _NumTicket = CarteJetable.GetNextNumTJ2()
            _HoteId = hoteId
            If _NumTicket = 0 Then
                _ErrorMessage = "Ticket de remplacement non disponible"
                Exit Sub
            End If
        End Sub
#End Region

#Region "Public functions"
        ''' <summary>
        ''' Declared without a return type, so callers receive the Boolean boxed as Object.
        ''' </summary>
        Public Shared Function DeleteTicketRemplace(ByVal hoteId As Integer)

            Dim sTxtRequete As String
            sTxtRequete = "  DELETE FROM TSF_CarteRemplace "
            sTxtRequete &= " WHERE Hote_Id = " & hoteId
            sTxtRequete &= "   AND CarteRemplace_Carte IS NOT NULL "
            sTxtRequete &= "   AND CarteRemplace_Emploi = " & CarteRemplaceEmploi.carteDistribue
            ' The bounds come from the current time shifted back by the current hour count and
            ' forward by 24 minus that count. At 14:35 this gives 00:35 today and 00:35 tomorrow
            ' before ToDateBDD formats them.
            sTxtRequete &= "   AND CarteRemplace_DateDebut >= " & ToDateBDD(System.DateTime.Now.AddHours(-System.DateTime.Now.Hour).ToString)
            sTxtRequete &= "   AND CarteRemplace_DateFin <= " & ToDateBDD(System.DateTime.Now.AddHours(24 - System.DateTime.Now.Hour).ToString)

            ' Only distributed-ticket rows with a card number, for this host and inside that
            ' window, are removed; False is returned only when BDD reports a failure.
            If Not BDD.ExecuteDelete(sTxtRequete) Then
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Also returns a boxed Boolean, since no return type is declared.
        ''' </summary>
        Public Shared Function DeleteTicketRemplace(ByVal listCarteRemplaceId As String)
            ' N'accepter qu'une liste d'identifiants numériques séparés par des virgules
            If listCarteRemplaceId Is Nothing OrElse Not Regex.IsMatch(listCarteRemplaceId, "^\s*\d+(\s*,\s*\d+)*\s*$") Then
                Return False
            End If

            Dim sTxtRequete As String
            sTxtRequete = "  DELETE FROM TSF_CarteRemplace "
            ' The validated list goes straight into the IN clause, so each id listed is deleted in
            ' one statement.
            sTxtRequete &= " WHERE CarteRemplace_Id IN (" & listCarteRemplaceId & ")"

            If Not BDD.ExecuteDelete(sTxtRequete) Then
                Return False
            End If

            Return True
        End Function
        Public Function GetTicketsRemplace() As DataSet
            ' Passing Nothing for both dates skips the date filters, and -1 for the establishment
            ' limits the result to Autorisation.GetListEtab.
            Return GetTicketsRemplace("", -1, Nothing, Nothing)
        End Function
        Public Function GetTicketsRemplace(ByVal filtre As String, _
                                           ByVal etabId As Integer, _
                                           ByVal dateDebut As Date, _
                                           ByVal dateFin As Date) As DataSet
            Dim ds As New DataSet
            ' The three resource managers supply labels that are embedded as quoted SQL literals,
            ' so each CASE returns display text instead of a code.
            Dim rmAppli As New Resources.ResourceManager("VELRELIA.Ressources.CarteRemplace", GetType(Ressources.Ressources).Assembly)
            Dim rmAnomalie As New Resources.ResourceManager("VELRELIA.Ressources.Anomalie", GetType(Ressources.Ressources).Assembly)
            Dim rmMode As New Resources.ResourceManager("VELRELIA.Ressources.Mode", GetType(Ressources.Ressources).Assembly)

            Dim sTxtRequete As String
            sTxtRequete = " SELECT CarteRemplace_Id, carteRemplace.Hote_Id, "
            sTxtRequete &= "   TSF_Hote.Etab_Id, Hote_EleNom, Hote_ElePre, Hote_EleCom, "
            sTxtRequete &= "   TSF_Division.Division_DivCod, TSF_Regime.Regime_Lib, "
            ' Takes one debit from that host's journal on the distribution day for the
            ' replacement-ticket act and surcharge type, divided by 100 and formatted with two
            ' decimals. For example, 250 becomes "2.50" using the database's decimal separator;
            ' the column is Null if there is no such entry.
            sTxtRequete &= " (SELECT To_Char(Float8(Journal_Mnt_Debit)/100, '990D00') FROM TSC_Journal "
            sTxtRequete &= " WHERE Journal_Usage = " & CInt(Usage.Autre)
            sTxtRequete &= "   AND Journal_Acte = " & CInt(ActeLogistique.Ticket_Repas_Remplace)
            sTxtRequete &= "   AND Hote_Id = carteRemplace.hote_Id"
            sTxtRequete &= "   AND Journal_Majoration = " & CInt(TypeDroit.TicketRepas)
            sTxtRequete &= "   AND Journal_Date_Heure_Action::Date = carteRemplace.CarteRemplace_DateDistrib::Date "
            sTxtRequete &= "   AND Journal_Mnt_Debit Is Not Null Limit 1) As Mnt_Majoration, CarteRemplace_Carte,"
            ' Cards at or above Constantes.CJ are shown offset by CJ; for example CJ + 42 appears
            ' as 42. Smaller cards go into the Parrain column instead, and a Null card counts as
            ' 0.
            sTxtRequete &= " 	CASE COALESCE(CarteRemplace_Carte, 0) >= " & Constantes.CJ
            sTxtRequete &= "     WHEN True  THEN CarteRemplace_Carte - " & Constantes.CJ
            sTxtRequete &= "     WHEN False THEN Null "
            sTxtRequete &= "   END AS CarteRemplace_Carte_CJ, "
            sTxtRequete &= " 	CASE COALESCE(CarteRemplace_Carte, 0) < " & Constantes.CJ
            sTxtRequete &= "     WHEN True  THEN CarteRemplace_Carte "
            sTxtRequete &= "     WHEN False THEN Null "
            sTxtRequete &= "   END AS CarteRemplace_Carte_Parrain, "
            ' Shows the name of the host whose own card number equals the replacement card, which
            ' only matches for card numbers kept in Hote_Carte.
            sTxtRequete &= " 	(SELECT Par.Hote_Elenom || ' ' || Par.Hote_Elepre FROM TSF_Hote AS Par WHERE Par.Hote_Carte = CarteRemplace_Carte ) AS Parrain, "
            sTxtRequete &= "   CarteRemplace_DateDebut, CarteRemplace_DateFin, "
            sTxtRequete &= "   CarteRemplace_Emploi,"
            sTxtRequete &= "   CASE CarteRemplace_Emploi "
            ' GetString receives the enum's integer converted to text, so the resource key is that
            ' number. An Emploi value other than these two yields Null.
            sTxtRequete &= "	    WHEN " & CInt(CarteRemplaceEmploi.carteDistribue) & "    THEN '" _
                       & rmAppli.GetString(CInt(CarteRemplaceEmploi.carteDistribue)) & "' "
            sTxtRequete &= "	    WHEN " & CInt(CarteRemplaceEmploi.carteJournee) & " THEN '" _
                       & rmAppli.GetString(CInt(CarteRemplaceEmploi.carteJournee)) & "' "
            sTxtRequete &= "   END AS CarteRemplace_Emploi_Lib, "
            sTxtRequete &= " 	CarteRemplace_DateDistrib, "
            sTxtRequete &= " CASE CarteRemplace_Anomalie "
            ' Anomaly codes other than the two listed appear as Null in the CarteRemplace_Anomalie
            ' column.
            sTxtRequete &= "	WHEN " & CInt(Anomalie.CarteRemplaceMalUtiliseeParStagiaire) & "         THEN '" _
                       & rmAnomalie.GetString(CInt(Anomalie.CarteRemplaceMalUtiliseeParStagiaire)) & "' "
            sTxtRequete &= "	WHEN " & CInt(Anomalie.CarteRemplaceMalUtiliseeParResident) & " THEN '" _
                       & rmAnomalie.GetString(CInt(Anomalie.CarteRemplaceMalUtiliseeParResident)) & "' "
            sTxtRequete &= " END AS CarteRemplace_Anomalie, "
            sTxtRequete &= " 	CarteRemplace_Remarque, "
            sTxtRequete &= " 	CarteRemplace_UtiliseAppli, CarteRemplace_Imprimee, "
            sTxtRequete &= " CASE TSF_Hote.Hote_Mode "
            sTxtRequete &= "	WHEN " & CInt(Mode.Inactif) & "        THEN '" _
                       & rmMode.GetString(CInt(Mode.Inactif)) & "' "
            sTxtRequete &= "	WHEN " & CInt(Mode.Permanent) & "       THEN '" _
                       & rmMode.GetString(CInt(Mode.Permanent)) & "' "
            sTxtRequete &= "	WHEN " & CInt(Mode.Resident) & " THEN '" _
                       & rmMode.GetString(CInt(Mode.Resident)) & "' "
            sTxtRequete &= " END AS Hote_Mode "
            sTxtRequete &= " FROM TSF_Hote "
            sTxtRequete &= "	  INNER JOIN TSF_CarteRemplace As carteRemplace ON TSF_Hote.Hote_Id = carteRemplace.Hote_Id "
            sTxtRequete &= "	  LEFT  JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id "
            sTxtRequete &= "	  LEFT  JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id "
            sTxtRequete &= " WHERE TSF_Hote.Hote_Supprime = False "
            ' When trainees are not used, hosts of that category are excluded.
            If Not CBool(ListParametre("UseStagiaire").Parametre_Valeur) Then
                sTxtRequete &= " AND TSF_Hote.Hote_Elecom <> " & EleCom.Stagiaire & " "
            End If
            ' Unless configuration allows it, hosts in an outgoing division are hidden; hosts with
            ' no division stay visible.
            If Not ConfigTS.Value("bVisuDivisionSortante", False) Then
                sTxtRequete &= " AND (TSF_Division.Division_Sortante = False "
                sTxtRequete &= "	OR TSF_Hote.Division_Id IS Null) "
            End If
            If _HoteId > 0 Then
                sTxtRequete &= " AND TSF_Hote.Hote_Id = " & _HoteId
            End If
            ' A positive establishment id restricts to that one; otherwise the list comes from
            ' Autorisation.GetListEtab.
            If etabId > 0 Then
                sTxtRequete &= " AND TSF_Hote.Etab_Id = " & etabId
            Else
                sTxtRequete &= "	  AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
            End If
            If dateFin <> Nothing Then
                ' The end date is moved one day forward because the comparison is strict. With
                ' dateFin on the 10th, tickets starting at any time on the 10th are included.
                sTxtRequete &= " AND CarteRemplace_DateDebut < " & ToDateBDD(dateFin.AddDays(1).ToString)
            End If
            ' Comparing with Nothing tests against the default Date, so only a date the caller
            ' actually set adds this bound. Tickets ending on or after it overlap the range.
            If dateDebut <> Nothing Then
                sTxtRequete &= " AND CarteRemplace_DateFin >= " & ToDateBDD(dateDebut.ToString)
            End If
            ' With no filter, hidden and blocked hosts are excluded as well. A non-empty filter is
            ' appended verbatim in place of those conditions, so it must begin with its own AND.
            If filtre = "" Then
                sTxtRequete &= " AND TSF_Hote.Hote_Supprime = False "
                sTxtRequete &= " AND TSF_Hote.Hote_Cache = False "
                sTxtRequete &= " AND TSF_Hote.Hote_Fiche_Bloque = False "
                If Not CBool(ListParametre("UseStagiaire").Parametre_Valeur) Then
                    sTxtRequete &= " AND TSF_Hote.Hote_Elecom <> " & EleCom.Stagiaire
                End If
                If Not ConfigTS.Value("bVisuDivisionSortante", False) Then
                    sTxtRequete &= " AND ((TSF_Hote.Division_Id IS NOT Null "
                    sTxtRequete &= "	AND TSF_Division.Division_Sortante = False) "
                    sTxtRequete &= "	OR TSF_Hote.Division_Id IS Null) "
                End If
            Else
                sTxtRequete &= filtre
            End If
            sTxtRequete &= " ORDER BY Hote_EleNom, Hote_ElePre, Hote_Id, CarteRemplace_DateDebut, CarteRemplace_Carte "
            ' Unlike the Boolean-returning methods, a query failure here is raised as an exception
            ' carrying BDD's message.
            If Not BDD.ExecuteSelect(sTxtRequete, "CarteRemplace", ds) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            Return ds
        End Function
        ''' <summary>
        ''' The enum passed in must define Titre, Nom, Prenom, Division, Regime, Carte1, Carte2,
        ''' Tarif and Monnaie. Enum.Parse raises for a missing name, which is caught below and makes
        ''' the method return Nothing.
        ''' </summary>
        Public Function GetDataToPrint(ByVal carteCodee As String, _
                                       ByVal enumChampsTicket As Type, _
                                       Optional ByVal mntMajoration As Integer = 0, _
                                       Optional ByVal reuseTicket As Boolean = False) As Hashtable
            Dim dataToPrint As New Hashtable
            Dim msgCarteJournee As String
            Dim oHote As Hote

            Try
                ' récupérer le num de carte
                If reuseTicket AndAlso _NumTicketExist > 0 Then
                    _NumTicket = _NumTicketExist
                Else
                    ' créer une carte remplacée pour continuité de service
                    CreateCarteRemplace(_NumTicket)
                End If
                ' L'adhérent
                oHote = New Hote(_HoteId)

                ' Lignes
                msgCarteJournee = "Remplace la carte " & vbNewLine
                ' The first field names the host's regular card and today's short date, for
                ' example "Remplace la carte", the card number, then "pour le" and a day such as
                ' "lun. 05 mars" depending on the current culture.
                msgCarteJournee &= oHote.Hote_Carte & vbNewLine
                msgCarteJournee &= "pour le " & System.DateTime.Today.ToString("ddd dd MMM")
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Titre"), msgCarteJournee)

                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Nom"), oHote.Hote_Elenom)
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Prenom"), oHote.Hote_Elepre)
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Division"), oHote.Division_Divcod)

                msgCarteJournee = oHote.Regime_Lib & vbLf
                msgCarteJournee &= "Attention: Ce ticket remplace votre carte" & vbLf
                msgCarteJournee &= "habituelle pour aujourd'hui. En cas" & vbLf
                msgCarteJournee &= "de perte, veuillez le signaler" & vbLf
                msgCarteJournee &= "immédiatement à l'intendance."

                ' inserer majoration
                If mntMajoration > 0 Then
                    msgCarteJournee &= vbCrLf & "Une majoration de " & Conversion.Convert.AmountToDecimal(mntMajoration) & " " & Environnement.Environnement.GetCurrencySymbol()
                    msgCarteJournee &= " a été prélevée."
                    InsertMajoration(mntMajoration, oHote)
                End If

                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Regime"), msgCarteJournee)
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Carte1"), carteCodee)
                ' Prints the ticket number offset by Constantes.CJ, the same offset that
                ' GetTicketsRemplace applies to CarteRemplace_Carte_CJ.
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Carte2"), (_NumTicket - Constantes.CJ).ToString)
                ' pas de tarif pour al carte de journée
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Tarif"), "")
                dataToPrint.Add(System.Enum.Parse(enumChampsTicket, "Monnaie"), Environnement.Environnement.GetCurrencySymbol)
                Return dataToPrint

            Catch ex As Exception
                ' Any failure, including a missing enum name or a database exception, is reported
                ' only through ErrorMessage.
                _ErrorMessage = ex.Message
                Return Nothing
            End Try
        End Function
        Public Function IsTicketExists() As Boolean
            ' Passing the field ByRef stores any ticket found into _NumTicketExist; the
            ' distribution date is passed as Nothing, so it is discarded.
            Return IsTicketExists(_HoteId, _NumTicketExist, Nothing)
        End Function
        Public Shared Function IsTicketExists(ByVal hoteId As Integer) As Boolean
            ' Both ByRef outputs receive Nothing, so only the True or False result reaches the
            ' caller.
            Return IsTicketExists(hoteId, Nothing, Nothing)
        End Function
        Public Shared Function IsTicketExists(ByVal hoteId As Integer, ByRef numTicketExist As Integer, ByRef dateDistrib As Date) As Boolean
            Dim ds As New DataSet
            Dim sTxtRequete As String
            sTxtRequete = "  SELECT CarteRemplace_Carte, CarteRemplace_DateDistrib FROM TSF_CarteRemplace "
            sTxtRequete &= " WHERE Hote_Id = " & hoteId
            sTxtRequete &= "   AND CarteRemplace_Carte IS NOT NULL "
            ' Only tickets not yet used in the application count, so a ticket already used does
            ' not block issuing or reusing another.
            sTxtRequete &= "   AND CarteRemplace_UtiliseAppli IS NULL"
            sTxtRequete &= "   AND CarteRemplace_Emploi = " & CarteRemplaceEmploi.carteDistribue
            ' Uses the same window as DeleteTicketRemplace: at 14:35, bounds of 00:35 today and
            ' 00:35 tomorrow before formatting.
            sTxtRequete &= "   AND CarteRemplace_DateDebut >= " & ToDateBDD(System.DateTime.Now.AddHours(-System.DateTime.Now.Hour).ToString)
            sTxtRequete &= "   AND CarteRemplace_DateFin <= " & ToDateBDD(System.DateTime.Now.AddHours(24 - System.DateTime.Now.Hour).ToString)
            ' A query failure is reported as False, just like finding nothing.
            If Not BDD.ExecuteSelect(sTxtRequete, "CarteRemplace", ds) Then
                Return False
            End If

            ' Only the first row is read. A Null card number counts as no ticket, even though the
            ' query already excludes such rows.
            If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0).Item(0)) Then
                numTicketExist = ds.Tables(0).Rows(0).Item(0)
                ' A Null distribution date is replaced with SiDbNull's Dateminimun fallback.
                dateDistrib = SiDbNull(ds.Tables(0).Rows(0).Item(1), RetourDbNull.Dateminimun)
                Return True
            End If

            Return False
        End Function

#End Region

#Region "Private functions"
        ''' <summary>
        ''' Raises an exception on any database failure instead of returning False, so the only
        ''' value it returns is True.
        ''' </summary>
        Private Function CreateCarteRemplace(ByVal numCarte As Integer) As Boolean
            Dim sTxtRequete As String
            ' supprimer les tickets remplaçés de cet hote non utilisés précedemment ( même journée)
            sTxtRequete = "  DELETE FROM TSF_CarteRemplace "
            sTxtRequete &= " WHERE Hote_Id = " & _HoteId
            sTxtRequete &= "   AND CarteRemplace_Carte IS NOT NULL "
            sTxtRequete &= "   AND CarteRemplace_Carte < " & Constantes.CJ
            sTxtRequete &= "   AND CarteRemplace_UtiliseAppli IS NULL"
            If Not BDD.ExecuteDelete(sTxtRequete) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            ' Inserer une carte remplacée
            sTxtRequete = " INSERT INTO TSF_CarteRemplace ("
            sTxtRequete &= " CarteRemplace_Id, Hote_Id, CarteRemplace_Carte, CarteRemplace_DateDistrib, "
            sTxtRequete &= " CarteRemplace_DateDebut, CarteRemplace_DateFin, CarteRemplace_Emploi, CarteRemplace_Imprimee"
            sTxtRequete &= " ) VALUES ( "
            ' NextId is evaluated by the database inside the INSERT, so the new row's id is never
            ' returned to this code.
            sTxtRequete &= "NextId('TSF_CarteRemplace'), "
            sTxtRequete &= _HoteId & ", "
            sTxtRequete &= numCarte.ToString & " ,"
            sTxtRequete &= ToDateBDD(System.DateTime.Now) & ","
            ' Start and end are both set to today's date with no time part, and DateDistrib keeps
            ' the full current time.
            sTxtRequete &= ToDateBDD(System.DateTime.Today) & ","
            sTxtRequete &= ToDateBDD(System.DateTime.Today) & ","
            sTxtRequete &= CarteRemplaceEmploi.carteDistribue & ","
            ' The row is marked as printed at creation, before the ticket is actually printed.
            sTxtRequete &= Boolean.TrueString
            sTxtRequete &= ")"

            If Not BDD.ExecuteInsert(sTxtRequete) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            Return True
        End Function
        ''' <summary>
        ''' Books the surcharge in its own database transaction; any failure rolls back, closes the
        ''' connection and raises the exception again.
        ''' </summary>
        Private Sub InsertMajoration(ByVal mntMajoration As Integer, ByVal oHote As Hote)

            Dim numCompte, numSsCompte As Integer

            ' get compte comptables
            If mntMajoration > 0 Then
                ' get compte de l'hote et du sous compte par défaut
                numCompte = Data.GetDefaultCompte(oHote.Etab_Id, _
                                                  Data.GetCompteAffect(Appli.Self, oHote.Hote_Elecom), _
                                                  RessourceCompte.GestionRepas)
                numSsCompte = Data.GetDefaultCompte(oHote.Etab_Id, _
                                                    Data.GetCompteAffect(Appli.Self, oHote.Hote_Elecom), _
                                                    RessourceCompte.MajorationTicketRepas)
                ' The connection is opened before the Try block, so an opening failure raises at
                ' once without an attempt to roll back.
                If Not BDD.Open Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
                Try
                    If Not BDD.BeginTransaction() Then
                        Throw New Exception(BDD.ErrorMessage)
                    End If

                    ' Commit data
                    Dim prixRepas As Integer = Resto.GetPrixRepas(oHote.Hote_Id, _
                                                                  Appli.Self, _
                                                                  Usage.Dejeuner, _
                                                                  Table.Tarif)
                    ' The act code is passed through EncodeToBit, and the serial number is passed
                    ' as text.
                    Resto.SaveMajoration(oHote.Hote_Id, _
                                         prixRepas, _
                                         Usage.Dejeuner, _
                                         System.DateTime.Now, _
                                         numCompte, _
                                         numSsCompte, _
                                         EncodeToBit(ActeLogistique.Ticket_Repas_Remplace), _
                                         "Majoration carte distribuée au Kiosk", _
                                         False, _
                                         Utils.GetNumSerie.ToString, Nothing)

                    ' req commit
                    If Not BDD.CommitTransaction Then
                        Throw New Exception(BDD.ErrorMessage)
                    End If
                Catch
                    ' The bare Catch handles failures thrown inside this block, including the
                    ' transaction-start and commit checks; the exception is raised again with its
                    ' original details.
                    BDD.RollbackTransaction(False)
                    BDD.Close()
                    Throw
                End Try
                ' Closing runs only after a successful commit, and a close failure is still raised
                ' as an exception.
                If Not BDD.Close Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
            End If 'mntMajoration > 0 

        End Sub

#End Region

#Region "Public properties"
        ''' <summary>
        ''' Empty until the constructor finds no ticket available or GetDataToPrint fails.
        ''' </summary>
        Public ReadOnly Property ErrorMessage() As String
            Get
                Return _ErrorMessage
            End Get
        End Property
        ''' <summary>
        ''' After a GetDataToPrint call that reused a ticket, this holds the reused number instead
        ''' of the one reserved at construction.
        ''' </summary>
        Public ReadOnly Property NumTicket() As Integer
            Get
                Return _NumTicket
            End Get
        End Property
        Public ReadOnly Property HoteId() As Integer
            Get
                Return _HoteId
            End Get
        End Property
        ''' <summary>
        ''' Writable so callers can supply a previously found ticket number that GetDataToPrint then
        ''' reuses when reuseTicket is True.
        ''' </summary>
        Public Property NumTicketExist() As Integer
            Get
                Return _NumTicketExist
            End Get
            Set(ByVal value As Integer)
                _NumTicketExist = value
            End Set
        End Property
#End Region
    End Class

#End Region
End Class
