' Builds printer-ready cafeteria tickets as strings, one for pre-orders and one for the day's
' article list, by appending lines formatted by the cafeteria printer's PreparerLigne to a
' StringBuilder. Both methods read their rows from the ArticleCafet entry of the Champs hashtable.
' The pre-order ticket expects a DataSet there and the article list expects a DataTable, so the
' caller must store the type that matches the method it calls. The pre-order ticket loops over
' guests and prints each guest's ordered lines grouped by VAT rate and formula, then totals,
' per-rate VAT, guest details and a partial paper cut. The article list walks rows in their given
' order, prints a header whenever the formula or family changes, and closes through
' FinTicketCafet.
Imports System.Text
Imports InfoPassage = VELRELIA.FCL.Passage.Infos.Infos
Imports VELRELIA.Conversion
Imports VELRELIA.Ressources
Imports Etablissement = VELRELIA.FCL.Etablissement
Imports Depileur = VELRELIA.FCL.Carte.Depileur
Imports Port = VELRELIA.IO.Ports
Imports Config = VELRELIA.IO.Config
Imports WinZip = VELRELIA.Ressources.WinZip
Imports InfosCarte = VELRELIA.FCL.Carte.Infos

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Produces one ticket section per row of the "Hote" table and concatenates them into a single
    ''' string; each section ends with a partial cut, so one print job yields separate tickets.
    ''' Champs is modified: its Etablissement entry is overwritten for each guest before that
    ''' guest's header is built.
    ''' </summary>
    Private Function ImprimerTicketCafetPrecommande(ByVal Champs As Hashtable) As String

        Dim Stb As New StringBuilder
        Dim TexteLigne As String

        Dim dtsPrecommande As DataSet
        Dim drPrecommande As DataRow

        Dim drCdd() As DataRow
        Dim drCdt As DataRow


        Dim EntetePrecom As String = ""
        Dim EntetePrecompropre As String = String.Empty
        Dim BornePrecom As String = String.Empty
        Dim DateDemandePrecom As String = String.Empty
        Dim UsagePrecom As String = String.Empty


        'Gestion de l'imprimante
        Dim Printer As Printer = CType(Printers(VELRELIA.[Global].Appli.Cafet), Printer)

        'Variables liées aux articles 
        Dim Ligne As String = ""


        'Variables liées à la personne
        Dim Etab_Nom As String

        ' CType throws InvalidCastException if the entry is not a DataSet; the set must contain
        ' both the "Hote" and "Precommande" tables.
        dtsPrecommande = CType(Champs(ChampsUtilsTicket.ArticleCafet), DataSet)


        For Each drPrecommande In dtsPrecommande.Tables("Hote").Rows


            'Récupération du nom de l'établissement
            Etab_Nom = CStr(drPrecommande("Etab_Nom"))

            ' Each address part is appended on its own line only when it is neither DBNull nor
            ' empty; postcode and town share one line, with the postcode followed by a space.
            If Not (IsDBNull(drPrecommande("EtabInfos_Adr1")) OrElse drPrecommande("EtabInfos_Adr1").ToString() = "") Then
                Etab_Nom &= ControlChars.CrLf & drPrecommande("EtabInfos_Adr1")
            End If
            If Not (IsDBNull(drPrecommande("EtabInfos_Adr2")) OrElse drPrecommande("EtabInfos_Adr2").ToString() = "") Then
                Etab_Nom &= ControlChars.CrLf & drPrecommande("EtabInfos_Adr2")
            End If

            If Not (IsDBNull(drPrecommande("EtabInfos_Cp")) OrElse drPrecommande("EtabInfos_Cp").ToString() = "") Then
                Etab_Nom &= ControlChars.CrLf & drPrecommande("EtabInfos_Cp") & " "
            End If
            If Not (IsDBNull(drPrecommande("EtabInfos_Ville")) OrElse drPrecommande("EtabInfos_Ville").ToString() = "") Then
                Etab_Nom &= drPrecommande("EtabInfos_Ville")
            End If

            ' Written back into Champs so that EnteteTicketCafetPrecommande, which only receives
            ' Champs, prints this guest's establishment; the previous guest's value is replaced.
            Champs(ChampsUtilsTicket.Etablissement) = Etab_Nom

            'PRECOMMANDE 2109
            EntetePrecom = "PRECOMMANDE " & drPrecommande("Precommande_Num")

            'Lieu De passage
            BornePrecom = CStr(Champs(ChampsUtilsTicket.BornePassage))


            'Pour Le  le usage
            UsagePrecom = "POUR LE " & drPrecommande("usage").ToString.ToUpper

            ' CDate throws on a DBNull reservation date; the day and month names follow the
            ' current culture.
            DateDemandePrecom = "DU " & CDate(drPrecommande("Passage_Reserv_Pour")).ToString("ddd dd MMM yyyy")

            'cREATION DE L'ENTETE


            EntetePrecompropre = EnteteTicketCafetPrecommande(Champs, EntetePrecom, BornePrecom, UsagePrecom, DateDemandePrecom)

            Stb.Append(EntetePrecompropre)

            '***************************
            'SAUT de ligne
            'Pour aérer le tout
            TexteLigne = ""
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
            '***************************


            drCdd = dtsPrecommande.Tables("Precommande").Select("Hote_Id = " & drPrecommande("Hote_Id"), "Tva_Taux ASC, Remise ASC")

            ' The rows selected above are sorted by Tva_Taux and then Remise, so all rows of one
            ' rate are contiguous; the per-rate accumulation below relies on that order.
            Dim ChangementTva As Boolean = False
            ' potTotal is the running amount for the current VAT rate and CptArticleCafet is the
            ' amount printed as Total TTC; they differ because offered articles outside formulas
            ' go into potTotal but not into the total.
            Dim potTotal As Integer = 0
            Dim CptArticleCafet As Integer = 0
            Dim LineFormules As Boolean = False
            ' IndiceFormules is the number of rows that make up one formula, qteFormule is the
            ' position of the current row within it, and FormulesId is the formula currently open,
            ' or -1 outside a formula.
            Dim IndiceFormules As Integer = 0
            Dim FormulesId As Integer = -1
            Dim qteFormule As Integer = 0
            Dim TvaPotPrec As Integer = 0
            Dim TvaPrec As Integer = 0
            Dim potArticle As Integer = 0
            Dim Article_Nb_Points As Integer = 0

            ' Maps each VAT rate to the amount accumulated for it; an entry is added when the rate
            ' changes and once more after the loop.
            Dim DictTvaPoint As New Hashtable
            Dim tvaTotalPt As Integer = 0
            ' tvaTotalPt counts processed rows and only serves to tell the first row from the
            ' others.
            Dim NbPointsFideliteHote As Integer = 0
            Dim hasArticleOffert As Boolean = False

            Dim Article_Pu_Ttc As Integer = 0

            For i As Integer = 0 To (drCdd.Length - 1)

                drCdt = drCdd(i)

                'Permettra de gérer les articles en promotion et faire une correspondance entre les tva et la quantité 
                'de points par tva par hote
                TvaPotPrec = Convert.SiDbNull(drCdt("Tva_Taux"))

                'Gestion de l'affichage des formules
                LineFormules = Not IsDBNull(drCdt("Formule_Id"))

                'Récupéation du nombre total de points par formules (Article_Nb_Points * Quantite)
                IndiceFormules = Convert.SiDbNull(drCdt("Formule_Length"))

                'Récupération du nombre de points par produit Hors formule
                Article_Nb_Points = IIf(LineFormules, drCdt("Formule_Nb_Points"), IIf(ChangementTva, 0, drCdt("Article_Nb_Points")))

                'Récupération de la quantité commandée (Formule et articles Hors formules)
                'quantite d'articleforumule *point par formule 
                'Sinon quantite articleHorFormule * nbPoints par articleHorFormul
                potArticle = drCdt("Nb_Article") * Article_Nb_Points

                Article_Pu_Ttc = Convert.SiDbNull(drCdt("Article_Nb_Points_Fidelite"), Convert.RetourDbNull.Zero)

                If hasArticleOffert = False AndAlso CType(drCdt("Article_Offert"), Boolean) Then
                    hasArticleOffert = True
                End If

                ' Closes the previous rate's bucket when the rate changes, but not on the first
                ' row, where TvaPrec still holds its initial 0. Example: rates 550, 550, 2000 add
                ' the entry for 550 at the third row, and 2000 is added after the loop. A rate
                ' that reappeared after another would make Add throw ArgumentException, which the
                ' sort prevents.
                If tvaTotalPt > 0 AndAlso TvaPrec <> TvaPotPrec Then

                    DictTvaPoint.Add(TvaPrec, potTotal)
                    potTotal = 0

                End If

                ' A row outside a formula closes any open formula, so the next formula row starts
                ' a new header.
                If IsDBNull(drCdt("Formule_Id")) Then

                    FormulesId = -1
                    qteFormule = 0
                    ' Offered articles are left out of the ticket total but still counted in their
                    ' rate's amount.
                    If Not drCdt("Article_Offert") Then
                        CptArticleCafet += potArticle
                    End If
                    potTotal += potArticle

                Else
                    qteFormule += 1

                    ' A new formula header starts when the id changes or when the current formula
                    ' already has all its rows. Example: with Formule_Length 2 and four rows of
                    ' the same id, the positions run 1, 2, then 3, which exceeds 2 and resets to
                    ' 1, so two headers print.
                    If FormulesId <> drCdt("Formule_Id") OrElse qteFormule > IndiceFormules Then
                        qteFormule = 1
                        ' A single formula prints on one line with its price; several print a
                        ' title line, then a quantity line showing the count, the unit price and
                        ' the amount.
                        If Math.Abs(drCdt("Nb_Article")) = 1 Then
                            TexteLigne = GetCafetFormule(CType(drCdt("Formule_Id"), Integer), True, CType(drCdt("Formule_Lib"), String), Convert.AmountToDecimal(potArticle))
                            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                        Else

                            TexteLigne = "FORMULE " & drCdt("Formule_Lib")
                            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                            TexteLigne = Space(4) & drCdt("Nb_Article") & " x " & Convert.AmountToDecimal(Article_Nb_Points) & "||" & Convert.AmountToDecimal(potArticle)
                            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                        End If

                        ' The formula's amount is counted once, at its header, and never per
                        ' component row.
                        CptArticleCafet += potArticle
                        potTotal += potArticle
                    End If

                    ' Components carry no price of their own, so their line shows a zero amount
                    ' and adds nothing to the totals.
                    potArticle = 0

                    FormulesId = drCdt("Formule_Id")
                    ' Overwrites the count in the DataSet row so the display step below prints the
                    ' component as a single line; the caller's DataSet keeps this change.
                    drCdt("Nb_Article") = 1

                End If

                ' A single item prints as one justified line; offered ones get a leading "*" and
                ' no amount, which the legend at the end explains. Larger counts print the label
                ' and then a quantity line. Example: Nb_Article 3 at 150 points per article gives
                ' potArticle 450.
                If Math.Abs(drCdt("Nb_Article")) = 1 Then
                    If CType(drCdt("Article_Offert"), Boolean) Then
                        TexteLigne = "*" & GetCafetFormule(FormulesId, False, CType(drCdt("Article_Lib"), String), "")
                    Else
                        TexteLigne = GetCafetFormule(FormulesId, False, CType(drCdt("Article_Lib"), String), Convert.AmountToDecimal(potArticle))
                    End If
                    Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                Else

                    TexteLigne = drCdt("Article_Lib")
                    Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                    'ligne de la quantite pour l article hors formule
                    TexteLigne = Space(4) & drCdt("Nb_Article") & " x " & Convert.AmountToDecimal(Article_Nb_Points) & "||" & Convert.AmountToDecimal(potArticle)


                    Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                End If



                ' Remembered for the rate-change test on the next row and for the final bucket
                ' after the loop.
                TvaPrec = TvaPotPrec

                tvaTotalPt += 1

            Next

            'Saut de ligne
            TexteLigne = ""
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))


            'total precommande
            TexteLigne = "Total TTC : " & Convert.AmountToDecimal(CptArticleCafet)
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Gras, Printer.FontTaille.Double, Printer.FontCouleur.Noir, Printer.Alignement.Droite))

            'total de la TVA
            If Not DictTvaPoint.ContainsKey(TvaPrec) Then
                ' Adds the last rate's bucket, which the loop never closes; with no rows at all,
                ' this adds rate 0 with amount 0.
                DictTvaPoint.Add(TvaPrec, potTotal)
            End If


            'Sast de ligne
            TexteLigne = ""
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))


            ' Hashtable enumeration order is not defined, so the VAT lines are not guaranteed to
            ' appear in rate order. The formula takes the VAT contained in a tax-inclusive amount,
            ' with rates scaled so that 10000 stands for 100 percent.
            For Each _Tva_Taux_id As Integer In DictTvaPoint.Keys

                ' The rate is applied to the accumulated total and divided by 10000 plus the
                ' rate. For example, 1234 at rate 550 gives 1234 * 550 / 10550 = 64.33, which
                ' the conversion to Integer rounds to 64.
                NbPointsFideliteHote = DictTvaPoint(_Tva_Taux_id) * _Tva_Taux_id / (10000 + _Tva_Taux_id)

                TexteLigne = "Dont TVA " & Convert.AmountToDecimal(_Tva_Taux_id) & " % = " & Convert.AmountToDecimal(NbPointsFideliteHote)

                Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Droite))

            Next


            'Sast de ligne
            TexteLigne = ""
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            ''''''message Precommande
            TexteLigne = "Ce montant sera débité lors de" & ControlChars.CrLf
            TexteLigne &= "votre passage à la cafétéria."

            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            TexteLigne = ""
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))


            ' The legend appears only if at least one row for this guest, formula components
            ' included, was marked offered.
            If hasArticleOffert Then

                TexteLigne = "* = article offert"
                Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            End If

            'On imprime un tiret dans le ticket
            TexteLigne = StrDup(30, "-")
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))

            'imprimantion du nom et du prenom des hotes
            TexteLigne = drPrecommande("Hote_Elenom") & " " & drPrecommande("Hote_Elepre")
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))


            TexteLigne = drPrecommande("Regime_Lib") & " - " & drPrecommande("Division_Divcod")
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            'Affichage du nombre de point du clients
            If Champs.ContainsKey(ChampsUtilsTicket.InfosPointsFidelite) Then

                ' NbPointsFideliteHote is reused here for the loyalty balance, and CInt throws if
                ' the stored value cannot convert. The same balance from Champs prints for every
                ' guest.
                NbPointsFideliteHote = CInt(Champs(ChampsUtilsTicket.InfosPointsFidelite))

                TexteLigne = "Solde points fidélité : " & NbPointsFideliteHote

                Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            End If

            'Sast de ligne
            TexteLigne = StrDup(30, "-")
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))


            'Sast de ligne
            TexteLigne = ""
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            'Impression de la date
            TexteLigne = "Le " & Date.Now.ToString("ddd dd/MM/yy HH:mm:ss")
            ' Prints the time of printing, not the reservation date shown in the header.
            Stb.Append(Printer.PreparerLigne(TexteLigne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            'Gestion de la coupure papier
            Stb.Append(Printer.PreparerCoupure(Printer.CoupurePapier.Partiel))

        Next

        ' Returns an empty string when the "Hote" table has no rows.
        Return Stb.ToString

    End Function

    ''' <summary>
    ''' Prints the articles of the given table in their row order, grouped under formula and family
    ''' headers; unlike the pre-order ticket, it starts with Printer.Init and ends through
    ''' FinTicketCafet, both writing into the same builder.
    ''' </summary>
    Private Function ImprimerTicketCafetListArticle(ByVal Champs As Hashtable) As String

        Dim Stb As New StringBuilder
        Dim Ligne As String
        Dim dt As DataTable
        Dim FamDiff As Boolean
        Dim dr As DataRow
        Dim Printer As Printer = CType(Printers(VELRELIA.[Global].Appli.Cafet), Printer)

        Stb.Append(Printer.Init)


        Ligne = EnteteTicketCafet(Champs, "ARTICLES DU JOUR", "Caisse " & Champs(ChampsUtilsTicket.BornePassage), String.Empty, String.Empty)
        Stb.Append(Ligne)


        Ligne = "Familles / "
        Stb.Append(Printer.PreparerLigne(Ligne, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' Each column is written as text, a number and a third field, each ending with a pipe; the
        ' numbers 22, 5 and 4 add up to 31, as do 23, 3 and 5 in the article lines and the single
        ' 31 used for formula articles.
        Ligne = "Articles" & "|" & 22 & "||"
        Ligne &= "Tch." & "|" & 5 & "||"
        Ligne &= "Pts." & "|" & 4 & "||"
        Stb.Append(Printer.PreparerLigne(Ligne, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
        Dim num_clavier As String = ""
        Dim Famille_Id_Prec As String = ""
        Dim Formule_Id_Prec As String = ""
        Dim isformulePrec As Boolean = False
        FamDiff = False
        ' Here ArticleCafet must hold a DataTable; CType throws InvalidCastException otherwise.
        dt = CType(Champs(ChampsUtilsTicket.ArticleCafet), DataTable)
        For Each dr In dt.Rows


            'récupération du numero clavier si le numéro clavier existe
            num_clavier = dr("Article_Clavier").ToString.Trim

            ' A numeric keyboard code is replaced by the character with that code, so "65" becomes
            ' "A"; non-numeric values print as they are, and a code outside the range Chr accepts
            ' throws ArgumentException.
            If Not num_clavier.Equals(String.Empty) AndAlso IsNumeric(num_clavier) Then num_clavier = Chr(num_clavier)

            isformulePrec = Not IsDBNull(dr("Formule_Id"))

            'Ajout du libelle de definition de formule ou hors formule
            If If(IsDBNull(dr("Formule_Id")), "-", dr("Formule_Id").ToString) <> Formule_Id_Prec Then
                ' DBNull maps to "-", so consecutive rows outside a formula form one group;
                ' Formule_Id_Prec starts empty, so the first row always opens a group. The group
                ' header takes its keyboard character and points from the group's first row.
                Ligne = vbCrLf

                Ligne &= IIf(isformulePrec, "FORMULE " & dr("Formule_Lib").ToString.Trim, "HORS FORMULE") & "|" & 23 & "|" & Printer.Alignement.Gauche & "|"

                Ligne &= num_clavier & "|" & 3 & "|" & 0 & "|"

                Ligne &= dr("Article_Nb_Points").ToString.Trim & "|" & 5 & "|" & 1 & "|"

                Stb.Append(Printer.PreparerLigne(Ligne, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                ' Tells the family header that a line break was already emitted, so the two
                ' headers are not separated by an extra blank line.
                FamDiff = True
            End If


            ' Family changes are tracked independently of formulas, so one formula group can
            ' contain several family headers; an empty label prints as "SANS FAMILLE".
            If If(IsDBNull(dr("Famille_Id")), "-", dr("Famille_Id").ToString) <> Famille_Id_Prec Then
                Ligne = IIf(FamDiff, "", vbCrLf)
                Ligne &= IIf(dr("Famille_Lib").ToString.Trim = "", "SANS FAMILLE", dr("Famille_Lib").ToString.Trim)
                Stb.Append(Printer.PreparerLigne(Ligne, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
                FamDiff = False
            End If


            'Ajout des articles

            If isformulePrec Then
                ' Formula articles use the full 31-character width because their keyboard
                ' character and points appear on the formula header; other articles carry their
                ' own.
                Ligne = dr("Article_Lib").ToString.Trim & "|" & 31 & "|" & 0 & "|"
            Else
                Ligne = dr("Article_Lib").ToString.Trim & "|" & 23 & "|" & 0 & "|"

                Ligne &= num_clavier & "|" & 3 & "|" & 0 & "|"

                Ligne &= dr("Article_Nb_Points").ToString.Trim & "|" & 5 & "|" & 1 & "|"
            End If

            Stb.Append(Printer.PreparerLigne(Ligne, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

            'Initialisation des variables precedentes
            Famille_Id_Prec = If(IsDBNull(dr("Famille_Id")), "-", dr("Famille_Id").ToString)
            ' Updated after printing so the next row compares against this one; DBNull maps to the
            ' same "-" used in the tests above.
            Formule_Id_Prec = If(IsDBNull(dr("Formule_Id")), "-", dr("Formule_Id").ToString)

        Next


        ' Appends the end of the ticket to the same builder before it is turned into the returned
        ' string.
        FinTicketCafet(Stb, Printer)
        Return Stb.ToString

    End Function


End Class
