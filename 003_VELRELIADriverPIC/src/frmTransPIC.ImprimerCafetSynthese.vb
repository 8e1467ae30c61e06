' Builds the text of three cafeteria summary tickets from a Hashtable of fields: passage counts
' grouped by service or by user, consumptions per article with an optional VAT breakdown, and a
' list of cash receipts. Each method takes its printer from Printers, appends Init, then the
' header from EnteteTicketCafet, then lines laid out by PreparerLigne, and lets FinTicketCafet
' close the StringBuilder before returning its text. Counts and amounts are summed as Integers,
' and amounts are shown through AmountToDecimal. The rows come from DataSets stored in Champs, so
' the table and column names used here are what the code that fills those fields must supply.
Imports VELRELIA.Port.GestionPortScanette
Imports System.Text
Imports System.Math
Imports VELRELIA.Conversion.Convert

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

#Region "Imprimer Ticket cafet"
    ''' <summary>
    ''' Prints one block per service, or per user when no per-service DataSet is present. Each block
    ''' has a tarif breakdown, an Elecom breakdown and a block total, and a grand total of all
    ''' blocks follows.
    ''' </summary>
    Private Function ImprimerTicketCafetPassages(ByVal Champs As Hashtable) As String
        Dim estSynthese As Boolean
        Dim dtsPass As DataSet
        ' tot_A holds the total of the current block and is reset after each block. totAllong
        ' accumulates those block totals for the grand total. Both start at zero as Integer
        ' locals.
        Dim iService, i, oldCodeGrille, totAllong, tot_A, tot_Rej, cpt_Rej As Integer
        Dim objPrinter As Printer
        Dim sbTicket As New StringBuilder
        Dim drw As DataRow
        Dim drwTarifs, drwElecoms As DataRow()
        Dim texte As String

        'Pour le format, utiliser la classe Printer
        'Pour avoir les proprietes, faire un Appli.Printer (l'Appli est en general le premier attribut)
        objPrinter = Printers([Global].Appli.RencontreDistribPIC)
        sbTicket.Append(objPrinter.Init)

        'En-tete du ticket
        Dim entetes As String = EnteteTicketCafet(Champs, "NOMBRE DE PASSAGES", Champs(ChampsUtilsTicket.Usage), Champs(ChampsUtilsTicket.Date), _
                                                  "Caisse " & Champs(ChampsUtilsTicket.BornePassage) & " - Relevé " & Champs(ChampsUtilsTicket.NumeroReleve))
        sbTicket.Append(entetes)

        'Grille des Passages
        If Champs.ContainsKey(ChampsUtilsTicket.PassagesCafetParService) Then
            dtsPass = CType(Champs(ChampsUtilsTicket.PassagesCafetParService), DataSet)
            estSynthese = True
        Else
            dtsPass = CType(Champs(ChampsUtilsTicket.PassagesCafetParUser), DataSet)
            estSynthese = False
        End If

        If estSynthese Then
            ' Service mode reads the tables Service, Tarif and Elecom. Tarif and Elecom rows are
            ' picked for each Service row by its JournalResto_Cft_Service value.
            For iService = 0 To dtsPass.Tables("Service").Rows.Count - 1

                ' An equality filter in DataTable.Select never matches a null column, so rows
                ' without a service code are gathered with "Is Null" and labelled as a service not
                ' yet closed.
                If IsDBNull(dtsPass.Tables("Service").Rows(iService).Item("JournalResto_Cft_Service")) Then
                    drwTarifs = dtsPass.Tables("Tarif").Select("JournalResto_Cft_Service Is " & "Null")
                    drwElecoms = dtsPass.Tables("Elecom").Select("JournalResto_Cft_Service Is " & "Null")
                    texte = "Service Non cloturé"
                    oldCodeGrille = -1
                Else
                    ' The code is converted to Integer and placed unquoted in the filter, so the
                    ' column is compared as a number.
                    oldCodeGrille = CInt(dtsPass.Tables("Service").Rows(iService).Item("JournalResto_Cft_Service"))
                    drwTarifs = dtsPass.Tables("Tarif").Select("JournalResto_Cft_Service = " & oldCodeGrille)
                    drwElecoms = dtsPass.Tables("Elecom").Select("JournalResto_Cft_Service = " & oldCodeGrille)
                    texte = "Service " & oldCodeGrille.ToString
                End If

                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                'detail Tarif
                For Each drw In drwTarifs
                    ' A row with no tarif number is labelled "Sans Tarif" and is padded the same
                    ' way as numbered tarifs.
                    If IsDBNull(drw("Journal_Num_Tarif")) Then
                        texte = " Sans " & "Tarif"
                        ' Dots pad the label plus the count to exactly 20 characters. Example: the
                        ' label " Tarif 3" (8 characters) and the count "12" give 20 - 10 = 10
                        ' dots, so the line is " Tarif 3..........12". If the label and count
                        ' exceed 20 characters, StrDup gets a negative count and raises an
                        ' ArgumentException.
                        texte &= StrDup(20 - (drw("Nb_Tarif").ToString.Trim & texte).Length, ".")
                        texte &= drw("Nb_Tarif").ToString.Trim
                    Else
                        texte = " Tarif " & drw("Journal_Num_Tarif").ToString.Trim
                        texte &= StrDup(20 - (drw("Nb_Tarif").ToString.Trim & texte).Length, ".")
                        texte &= drw("Nb_Tarif").ToString.Trim
                    End If
                    ' Tarif lines are detail only: Nb_Tarif is never added to tot_A, so the block
                    ' total counts Elecom rows alone.
                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                            Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                Next

                'Espace
                texte = ""
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                'detail Elecom
                For Each drw In drwElecoms
                    ' Each Elecom row is labelled by its Hote_Elecom value and padded to 20
                    ' characters like the tarif lines.
                    texte = " " & drw("Hote_Elecom").ToString.Trim
                    texte &= StrDup(20 - (drw("Nb_Elecom").ToString.Trim & texte).Length, ".")
                    texte &= drw("Nb_Elecom").ToString.Trim

                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                            Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                    ' Only Nb_Elecom feeds the block total, and the column value is converted to
                    ' Integer at run time.
                    tot_A += drw("Nb_Elecom")
                Next

                'Total des pass
                texte = " " & StrDup(20, "-")
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                ' The block total uses the same padding. Example: tot_A = 45 gives 20 - (6 + 2) =
                ' 12 dots after " Total".
                texte = " Total"
                texte &= StrDup(20 - (tot_A.ToString & texte).Length, ".")
                texte &= tot_A.ToString

                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                ' Together with the next blank line, this leaves two empty lines between one block
                ' and the next.
                texte = ""
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                       Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                'Espace
                texte = ""
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                       Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                ' The block total is folded into the grand total and then reset, so the next
                ' service starts from zero.
                totAllong += tot_A
                tot_A = 0
            Next

        Else 'synthese user
            Dim strUser As String
            ' User mode reads the tables User, Tarif and Elecom and matches them on Journal_User.
            For i = 0 To dtsPass.Tables("User").Rows.Count - 1
                strUser = dtsPass.Tables("User").Rows(i).Item("Journal_User")

                ' The user name goes through ToTxtBDD before it is placed in the Select filter
                ' text.
                drwTarifs = dtsPass.Tables("Tarif").Select("Journal_User = " & ToTxtBDD(strUser))
                drwElecoms = dtsPass.Tables("Elecom").Select("Journal_User = " & ToTxtBDD(strUser))

                texte = "Utilisateur '" & strUser.ToString & "'"
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                'detail Tarif
                For Each drw In drwTarifs
                    If IsDBNull(drw("Journal_Num_Tarif")) Then
                        texte = " Sans " & "Tarif"
                        texte &= StrDup(20 - (drw("Nb_Tarif").ToString.Trim & texte).Length, ".")
                        texte &= drw("Nb_Tarif").ToString.Trim
                    Else
                        texte = " Tarif " & drw("Journal_Num_Tarif").ToString.Trim
                        texte &= StrDup(20 - (drw("Nb_Tarif").ToString.Trim & texte).Length, ".")
                        texte &= drw("Nb_Tarif").ToString.Trim
                    End If
                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                            Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
                Next

                'Espace
                texte = ""
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                'detail Elecom
                For Each drw In drwElecoms
                    ' Unlike service mode, the label gets an "s" when the count is not zero, and
                    ' that letter counts toward the 20 characters. Example: host "Host" with count
                    ' 3 gives " Hosts" (6 characters) plus "3", so 13 dots follow.
                    texte = " " & drw("Hote_Elecom").ToString.Trim & IIf(drw("Nb_Elecom") = 0, "", "s")
                    texte &= StrDup(20 - (drw("Nb_Elecom").ToString.Trim & texte).Length, ".")
                    texte &= drw("Nb_Elecom").ToString.Trim

                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                            Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                    ' The block total again counts only Elecom rows, as in service mode.
                    tot_A += drw("Nb_Elecom")
                Next

                'Total des pass
                texte = " " & StrDup(20, "-")
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                texte = " Total"
                texte &= StrDup(20 - (tot_A.ToString & texte).Length, ".")
                texte &= tot_A.ToString

                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                texte = ""
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                       Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                'Espace
                texte = ""
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                       Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                ' The user total goes into the grand total and is reset before the next user.
                totAllong += tot_A
                tot_A = 0
            Next
        End If

        'Espace
        texte = ""
        ' A blank line separates the last block from the grand total.
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
               Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        'Total des Pass
        texte = "Total général"
        ' "Total général" is 13 characters long. A grand total of 120 therefore gets 20 - 16 = 4
        ' dots, and a total with eight or more digits makes the StrDup count negative.
        texte &= StrDup(20 - (totAllong.ToString & texte).Length, ".")
        texte &= totAllong.ToString

        sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        'Sortie
        FinTicketCafet(sbTicket, objPrinter)

        'Renvoie le resultat
        Return sbTicket.ToString
    End Function

    ''' <summary>Imprimer le ticket synthese des consommations cafet</summary>
    ''' <param name="Champs">Hashtable des champs à mettre dans le ticket</param>
    ''' <returns>Le texte correctement formaté pour le type de format</returns>
    ''' <remarks>A n'utiliser que pour les ticket de la cafet</remarks>
    Private Function ImprimerTicketCafetSynthese(ByVal Champs As Hashtable) As String
        ' montantHt holds the Tva_Taux rate, not an amount. oldTva keeps the previous article's
        ' rate across both article passes. montantTva is the running sum for the current run of
        ' equal rates.
        Dim montant, montantTotal, montantTva, montantHt, oldTva, i As Integer
        Dim objPrinter As Printer
        Dim sbTicket As New StringBuilder
        Dim drwArt As DataRow
        Dim drwArts, drwArtsHorsFormule, drwTarifs As DataRow()
        Dim texte As String
        Dim DsArticle As DataSet
        ' CollecTva maps each VAT rate to the sum of article amounts at that rate. A sum is stored
        ' only when the rate changes between consecutive articles, and once more just before
        ' printing.
        Dim CollecTva As Hashtable

        'Pour le format, utiliser la classe Printer
        'Pour avoir les proprietes, faire un Appli.Printer (l'Appli est en general le premier attribut)
        objPrinter = Printers([Global].Appli.RencontreDistribPIC)
        sbTicket.Append(objPrinter.Init)

        'En-tete du ticket
        Dim entetes As String = EnteteTicketCafet(Champs, "CONSOMMATIONS", Champs(ChampsUtilsTicket.Date), Champs(ChampsUtilsTicket.Usage), _
                                                  "Caisse " & Champs(ChampsUtilsTicket.BornePassage) & " - Relevé " & Champs(ChampsUtilsTicket.NumeroReleve))
        sbTicket.Append(entetes)

        montantTotal = 0
        montantTva = 0
        CollecTva = New Hashtable

        DsArticle = CType(Champs(ChampsUtilsTicket.ArticleCafet), DataSet)

        'Articles en formule
        drwArts = DsArticle.Tables("Article").Select("isFormule=true")
        ' Runs of equal rates are detected in the order Select returns the rows, so the rate
        ' breakdown depends on that order.
        If drwArts.Length > 0 Then
            ' Column headers are pipe-separated segments that PreparerLigne lays out in Justifier
            ' mode. The article rows below also give 23 as the second segment of their label
            ' column.
            texte = "Formule|23" & "||"
            texte &= "Nombre|8" & "||"
            texte &= "Montant|8" & "||"

            sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

            For Each drwArt In drwArts
                ' Null amounts and rates are replaced through SiDbNull before the Integer
                ' arithmetic below.
                montant = SiDbNull(drwArt("Montant"), RetourDbNull.Defaut)
                montantHt = SiDbNull(drwArt("Tva_Taux"), RetourDbNull.Defaut)

                ' Whenever the rate changes, the running sum is added to the sum already stored
                ' for the previous rate. The montantTotal >
                ' 0 guard skips the first row, where oldTva still holds its default of 0.
                If montantTotal > 0 AndAlso oldTva <> montantHt Then
                    ' CInt of a missing Hashtable entry is 0, so the first flush for a rate
                    ' creates its entry and later runs at the same rate add to it. Example: rates
                    ' 550, 550, 2000, 550 with amounts 100, 200, 300, 400 store 300 under 550 when
                    ' 2000 arrives and 300 under 2000 when 550 returns. The last 400 is added at
                    ' print time, giving 700 under 550.
                    CollecTva(oldTva) = CInt(CollecTva(oldTva)) + montantTva
                    montantTva = 0
                End If

                montantTotal += montant
                montantTva += montant

                texte = drwArt("Article_Lib").ToString.Trim & "|23|" & 0 & "|"
                texte &= drwArt("Nb_Article").ToString.Trim & "|5|" & 1 & "|"
                texte &= AmountToDecimal(montant) & "|9|" & 1 & "|"
                texte &= "-|2|" & 1

                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                            Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

                ' The article's tarif rows are found by Article_Id, which passes through ToTxtBDD
                ' into the filter.
                drwTarifs = DsArticle.Tables("Tarif").Select("Article_Id = " & ToTxtBDD(drwArt("Article_Id")))
                For i = 0 To drwTarifs.Length - 1
                    ' Tarif amounts reuse montant after the totals were already updated. They are
                    ' printed but never added to montantTotal or to the VAT sums.
                    montant = SiDbNull(drwTarifs(i)("Montant"))

                    texte = "   Tarif " & drwTarifs(i)("Journal_Num_Tarif").ToString.Trim & "|23|" & 0 & "|"
                    texte &= drwTarifs(i)("Nb_Article").ToString.Trim & "|5|" & 1 & "|"
                    texte &= AmountToDecimal(montant) & "|9|" & 1 & "|"

                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                                Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                Next

                ' The rate is remembered after the tarif lines, so the next article, in this pass
                ' or the next, can detect a change.
                oldTva = montantHt
            Next
        End If

        'Articles hors formule
        drwArtsHorsFormule = DsArticle.Tables("Article").Select("isFormule=false")
        ' The second pass continues with the oldTva, montantTva and montantTotal left by the
        ' first, so a run of one rate can span both passes.
        If drwArtsHorsFormule.Length > 0 Then

            'Article sans formule
            Dim oldFormule As Integer = -1
            For Each drwArt In drwArtsHorsFormule

                ' oldFormule starts at -1. A blank line and a section header are printed whenever
                ' inFormule differs from the value stored for the previous row, so rows that
                ' alternate inFormule values repeat the header.
                If oldFormule <> drwArt("inFormule") Then
                    sbTicket.Append(objPrinter.PreparerLigne("", Printer.FontStyle.Gras, Printer.FontTaille.Normal, _
                                                            Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

                    ' The header says whether the articles below belong to a formule or stand
                    ' outside one.
                    texte = "Article" & IIf(CBool(drwArt("inFormule")), " d'une formule", " hors formule") & "|23||"
                    texte &= "Nombre|8" & "||"
                    texte &= "Montant|8" & "||"

                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                End If
                oldFormule = drwArt("inFormule")

                ' Articles inside a formule still add their Montant to the total and to the VAT
                ' sums, even though their amount cell is printed blank.
                montant = SiDbNull(drwArt("Montant"), RetourDbNull.Defaut)
                montantHt = SiDbNull(drwArt("Tva_Taux"), RetourDbNull.Defaut)

                If montantTotal > 0 AndAlso oldTva <> montantHt Then
                    CollecTva(oldTva) = CInt(CollecTva(oldTva)) + montantTva
                    montantTva = 0
                End If

                montantTotal += montant
                montantTva += montant

                texte = drwArt("Article_Lib").ToString.Trim & "|23|" & 0 & "|"
                texte &= drwArt("Nb_Article").ToString.Trim & "|5|" & 1 & "|"
                ' For an article inside a formule the amount cell is empty. IIf evaluates both
                ' branches, so AmountToDecimal runs in either case. The third segment here is
                ' Printer.Alignement.Droite where the formule rows use 1.
                texte &= IIf(CBool(drwArt("inFormule")), "", AmountToDecimal(montant)) & "|9|" & Printer.Alignement.Droite & "|"
                texte &= "-|2|" & 1

                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                            Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

                drwTarifs = DsArticle.Tables("Tarif").Select("Article_Id = " & ToTxtBDD(drwArt("Article_Id")))
                For i = 0 To drwTarifs.Length - 1
                    montant = SiDbNull(drwTarifs(i)("Montant"))

                    texte = "   Tarif " & drwTarifs(i)("Journal_Num_Tarif").ToString.Trim & "|23|" & 0 & "|"
                    texte &= drwTarifs(i)("Nb_Article").ToString.Trim & "|5|" & 1 & "|"
                    ' Tarif sub-lines of formule articles are blanked the same way, and their
                    ' amounts are still not counted.
                    texte &= IIf(CBool(drwArt("inFormule")), "", AmountToDecimal(montant)) & "|9|" & Printer.Alignement.Droite & "|"

                    sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                                Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
                Next

                oldTva = montantHt
            Next
        End If

        'Espace
        texte = ""
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
               Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        'Total
        texte = "Total TTC : " & AmountToDecimal(montantTotal)

        ' Total TTC is montantTotal, the sum of the article amounts from both passes, printed in
        ' double size and aligned right.
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Double, Printer.FontCouleur.Noir, Printer.Alignement.Droite))

        'Les entrées par Tva differente
        If CBool(Champs(ChampsUtilsTicket.ImprimeTva)) Then
            ' The breakdown is printed only when the ImprimeTva field converts to True. The last
            ' run of rates was never stored, because no later change triggered it. It is added
            ' when its sum is non-zero or when its rate has no entry yet, so at least one VAT line
            ' appears. With no articles at all, this yields rate 0 with amount 0.
            If Not CollecTva.ContainsKey(oldTva) OrElse montantTva <> 0 Then
                CollecTva(oldTva) = CInt(CollecTva(oldTva)) + montantTva
            End If

            Dim tauxTva As Integer
            Dim montantTauxTva As Integer

            'Espace
            texte = ""
            sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            ' Hashtable keys come out in no defined order, so the VAT lines are not guaranteed to
            ' be sorted by rate.
            For Each tauxTva In CollecTva.Keys
                ' Tax-inclusive amount times rate, divided by 10000 plus the rate, both as stored
                ' integers. For example, 1055 * 550 / 10550 = 55. The division yields a Double, and
                ' assigning it to an Integer rounds to nearest, ties to even: 1234 * 550 / 10550 =
                ' 64.33 becomes 64.
                montantTauxTva = (CollecTva(tauxTva) * tauxTva) / (10000 + tauxTva)
                ' The rate goes through AmountToDecimal, the same formatter as the amounts.
                texte = "Dont TVA " & AmountToDecimal(tauxTva) & " % = " & AmountToDecimal(montantTauxTva)
                sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Droite))
            Next
        End If

        'Sortie
        FinTicketCafet(sbTicket, objPrinter)

        'Renvoie le resultat
        Return sbTicket.ToString
    End Function

    ''' <summary>Imprimer le ticket synthese des encaissements cafet</summary>
    ''' <param name="Champs">Hashtable des champs à mettre dans le ticket</param>
    ''' <returns>Le texte correctement formaté pour le type de format</returns>
    ''' <remarks>A n'utiliser que pour les ticket de la cafet</remarks>
    Private Function ImprimerTicketCafetSyntheseEncaiss(ByVal Champs As Hashtable) As String
        ' Lists each receipt with its time, or its date and time, and its amount, then the sum of
        ' all amounts. estSynth is declared but not read in this method.
        Dim montant, montantTotal, i As Integer
        Dim objPrinter As Printer
        Dim sbTicket As New StringBuilder
        Dim texte As String
        Dim estSynth, avecTicket As Boolean
        Dim encaissement As DataTable
        Dim drwEncaiss As DataRow
        Dim dateEncaiss As Date

        'Pour le format, utiliser la classe Printer
        'Pour avoir les proprietes, faire un Appli.Printer (l'Appli est en general le premier attribut)
        objPrinter = Printers([Global].Appli.RencontreDistribPIC)
        sbTicket.Append(objPrinter.Init)

        'En-tete du ticket
        Dim entetes As String = EnteteTicketCafet(Champs, "ENCAISSEMENTS", Champs(ChampsUtilsTicket.Date), "", _
                                                  "Caisse " & Champs(ChampsUtilsTicket.BornePassage) & " - Relevé " & Champs(ChampsUtilsTicket.NumeroReleve))
        sbTicket.Append(entetes)

        ' A two-column header separated by a pipe, which PreparerLigne justifies across the line.
        texte = "Date/Heure|Montant"
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

        ' Receipts are read from the first table of the DataSet stored under the ArticleCafet key.
        encaissement = CType(Champs(ChampsUtilsTicket.ArticleCafet), DataSet).Tables(0)
        ' avecTicket is True when the Date field text does not contain "au". Any occurrence of
        ' those two letters anywhere in that text switches every line to date plus time.
        avecTicket = Champs(ChampsUtilsTicket.Date).ToString.IndexOf("au") = -1

        'Encaissements Normal
        For i = 0 To encaissement.Rows.Count - 1
            drwEncaiss = encaissement.Rows(i)

            ' A null Mnt is replaced through SiDbNull, while DateEncaiss is cast to Date without
            ' such a check.
            montant = SiDbNull(drwEncaiss("Mnt"), RetourDbNull.Defaut)
            dateEncaiss = drwEncaiss("DateEncaiss")

            ' Every receipt amount adds to the total, including zero and negative ones.
            montantTotal += montant

            If avecTicket Then
                ' ToShortTimeString and ToShortDateString follow the current culture's formats.
                texte = dateEncaiss.ToShortTimeString & "|" & AmountToDecimal(montant)
            Else
                texte = dateEncaiss.ToShortDateString & " " & dateEncaiss.ToShortTimeString & "|" & AmountToDecimal(montant)
            End If

            sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
        Next

        'Espace
        texte = ""
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
               Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        'Total
        texte = "Total"
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Double, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' The Monnaie text gets an "s" only when the total is above zero, so a total of zero or
        ' below shows it unchanged.
        texte = "encaissé : " & AmountToDecimal(montantTotal) & " " & Champs(ChampsUtilsTicket.Monnaie) & IIf(montantTotal > 0, "s", "")
        sbTicket.Append(objPrinter.PreparerLigne(texte, _
                                        Printer.FontStyle.Gras, Printer.FontTaille.Double, Printer.FontCouleur.Noir, Printer.Alignement.Droite))

        'Sortie
        FinTicketCafet(sbTicket, objPrinter)

        'Renvoie le resultat
        Return sbTicket.ToString
    End Function

#End Region

End Class
