' Builds the complete print stream for a cafeteria or meal ticket and returns it as a string,
' using the printer registered for the cafet application. Printer.Init comes first, then the
' header, the article lines, the total with an optional VAT breakdown, the legends, the customer
' balance block, the custom footer and a timestamp, all added in order through
' Printer.PreparerLigne. A first pass over the article DataTable prints each line and also sets
' the per-rate totals and the offered, tray and detachable flags that later sections read. A
' second pass, skipped for duplicates, adds a partial cut and a "Bon pour" voucher for each
' detachable article that still has units owed. A full paper cut ends the stream.
Imports VELRELIA.Conversion
Imports VELRELIA.Global
Imports VELRELIA.Depileur
Imports VELRELIA.Port
Imports VELRELIA.IO
Imports VELRELIA.Ressources
Imports VELRELIA.Config
Imports System.Text

Partial Public Class frmTransPIC
    Inherits Form

    '''<summary>Impression d'un ticket pour transaction cafet/repas</summary>
    '''<remarks>Doc ART 161, ...</remarks>
    Private Function ImprimerTicketCafetRepas(ByVal Champs As Hashtable) As String
        Dim Printer As Printer
        Dim Builder As New StringBuilder
        Dim Ligne As String
        Dim TitreTicket As String = ""
        Dim IntituleTicket As String = ""
        ' Starts False by default and becomes True once any non-discount row is detachable; it
        ' gates the voucher section at the end.
        Dim Detache As Boolean
        Dim Tables As Boolean
        Dim DtTickets As DataTable
        Dim Total() As DataRow
        Dim Quantite As Integer
        ' The key is the row's Tva_Taux as an Integer and the value is the sum of that rate's line
        ' amounts from AmountToInteger; discount rows are never added.
        Dim Cummul As Hashtable
        ' In the first loop this counts non-discount rows. The voucher section later overwrites it
        ' with the number of units owed for each detachable article.
        Dim NbTickets As Integer
        Dim LastTva As Integer
        Dim MontantLigne As Integer
        Dim MontantTva As Integer
        Dim Row As DataRow
        Dim TypeTva As String
        Dim IndexArticle As Integer
        Dim Offert As Boolean

        Printer = Printers(Appli.Cafet)

        Builder.Append(Printer.Init)

        ' RepriseTicket takes precedence: when both flags are set, only the replacement title is
        ' printed and "DUPLICATA" is not.
        If CType(Champs(ChampsUtilsTicket.RepriseTicket), Boolean) = True Then
            TitreTicket = "Annule et remplace le ticket précédent"
        Else
            If CType(Champs(ChampsUtilsTicket.Duplicata), Boolean) = True Then
                TitreTicket = "DUPLICATA"
            End If
        End If

        ' -1 marks the absence of a pre-order, and IntituleTicket then stays empty.
        If Not Champs(ChampsUtilsTicket.NumeroPrecommande) = -1 Then
            IntituleTicket = "Précommande " & Champs(ChampsUtilsTicket.NumeroPrecommande)
        End If

        Ligne = EnteteTicketCafet(Champs,
                                  TitreTicket,
                                  "Caisse " & Champs(ChampsUtilsTicket.BornePassage) & "  -  Ticket " &
                                  Champs(ChampsUtilsTicket.NumeroTicket),
                                  IntituleTicket,
                                  "")
        Builder.Append(Ligne)

        ' Entête perso 
        Ligne = Champs(ChampsUtilsTicket.EntetePerso)
        Builder.Append(Printer.PreparerLigne(Ligne))

        Ligne = ""
        Builder.Append(Printer.PreparerLigne(Ligne))

        NbTickets = 0
        LastTva = 0
        Cummul = New Hashtable
        TypeTva = ""
        ' Each row must supply every column read below; Tva_Taux goes through SiDbNull, while the
        ' other columns are used directly.
        DtTickets = CType(Champs(ChampsUtilsTicket.ArticleCafet), DataTable)
        Tables = False
        IndexArticle = -1
        Offert = False

        For LigneTktCount As Integer = 0 To DtTickets.Rows.Count - 1
            Row = DtTickets.Rows(LigneTktCount)
            LastTva = CType(SiDbNull(Row("Tva_Taux")), Integer)

            ' Case pour forcer affichage en mode détaillé hors remise OU formules
            Tables = Not IsDBNull(Row("Formule_Id")) And Not Row("Formule")

            '############################################################
            ' Si article offert
            '############################################################
            If Not Offert AndAlso Row("ArticleOffert") Then
                Offert = Row("ArticleOffert")
            End If

            ' Vérification si article ou formule
            If IsDBNull(Row("Article_Id")) Then
                IndexArticle = -1
            Else
                IndexArticle = Row("Article_Id")
            End If

            ' Quantite holds the Formule_Id, or -1 without one, and is passed as the first
            ' argument of GetCafetFormule.
            If IsDBNull(Row("Formule_Id")) Then
                Quantite = -1
            Else
                Quantite = Row("Formule_Id")
            End If

            ' Discount rows are printed with their price but skip Cummul, NbTickets and the
            ' Detache flag, so they never affect the VAT lines.
            If Row("Remise") Then
                Ligne = GetCafetFormule(Row("Formule_Id"),
                                        Row("Formule"),
                                        Row("Article_Lib"),
                                        Row("Prix_Montant"))

                Builder.Append(Printer.PreparerLigne(Ligne, , , , Printer.Alignement.Justifier))
            Else
                If Not Cummul.Contains(LastTva) Then
                    Cummul.Add(LastTva, 0)
                End If

                ' Quantity times the integer amount. For example, 3 articles at an AmountToInteger
                ' price of 250 give 750; a negative Nb_Article gives a negative amount, which
                ' lowers that rate's total.
                MontantLigne = CInt(Row("Nb_Article") * AmountToInteger(Row("Prix_Montant")))

                Cummul.Item(LastTva) += MontantLigne

                ' Math.Abs lets a single returned unit (-1) also use the one-line layout. Offered
                ' items print without a price and are prefixed with "*".
                If Math.Abs(Row("Nb_Article")) = 1 Then
                    ' Pour un article offert on met l'étoile devant.
                    If Row("ArticleOffert") Then
                        Ligne = "*" & GetCafetFormule(Quantite,
                                                      Row("Formule"),
                                                      Row("Article_Lib"),
                                                      "")
                    Else
                        ' TypeTva is set by any single-unit, non-offered tray line. After the
                        ' loop it stays set, and the "+" legend further down depends on it.
                        If Row("Article_Plateau") Then
                            TypeTva = "+"
                        End If

                        Ligne = GetCafetFormule(Quantite,
                                                Row("Formule"),
                                                If(CBool(Row("Article_Plateau")), "+", "") & Row("Article_Lib"),
                                                Row("Prix_Montant")
                                               )
                    End If

                    Builder.Append(Printer.PreparerLigne(Ligne, , , , Printer.Alignement.Justifier))
                Else
                    ' For more than one unit, the name is printed on its own line, followed by an
                    ' indented justified line with quantity, unit price and line amount.
                    Ligne = Row("Article_Lib")

                    Builder.Append(Printer.PreparerLigne(Ligne))

                    Ligne = Space(4) &
                            Row("Nb_Article") & " x " &
                            Row("Prix_Montant") & "||" &
                            AmountToDecimal(MontantLigne)

                    Builder.Append(Printer.PreparerLigne(Ligne, , , , Printer.Alignement.Justifier))
                End If

                ' Only non-discount rows can set this flag.
                If Not Detache AndAlso Row("Article_Detache") Then
                    Detache = True
                End If

                NbTickets += 1
            End If
        Next

        ' Imprimer
        Ligne = ""
        Builder.Append(Printer.PreparerLigne(Ligne))

        ' The total comes from MontantTotal in Champs and is not recomputed from Cummul, so it can
        ' differ from the sum of the lines.
        Ligne = "Total TTC : " & Champs(ChampsUtilsTicket.MontantTotal)
        Builder.Append(Printer.PreparerLigne(Ligne,
                                            Printer.FontStyle.Gras, Printer.FontTaille.Double,
                                            Printer.FontCouleur.Noir, Printer.Alignement.Droite))

        If Champs(ChampsUtilsTicket.ImprimeTva) Then
            Ligne = ""
            Builder.Append(Printer.PreparerLigne(Ligne))

            For Each Key As Integer In Cummul.Keys
                ' The included VAT is taken from the summed line amount. For example, a
                ' total of 1234 at key 550 gives 1234 * 550 / 10550 = 64.33, which becomes 64.
                ' CType to Integer rounds exact halves to the nearest even value. Hashtable
                ' key order is unspecified, so the VAT lines can print in any order.
                MontantTva = CType(Cummul.Item(Key) * Key / (10000 + Key), Integer)

                Ligne = "Dont TVA " & AmountToDecimal(Key) &
                        " % = " & AmountToDecimal(MontantTva)
                Builder.Append(Printer.PreparerLigne(Ligne, , , , Printer.Alignement.Droite))
            Next
        End If

        ' 
        ' Fin de ticket
        '
        Ligne = ""
        Builder.Append(Printer.PreparerLigne(Ligne))
        Ligne = ""
        Builder.Append(Printer.PreparerLigne(Ligne))

        If Offert Then
            Ligne = "* = article offert"
            Builder.Append(Printer.PreparerLigne(Ligne))
        End If

        If TypeTva <> "" Then
            Ligne = "+ = plateau standard"
            Builder.Append(Printer.PreparerLigne(Ligne))
        End If

        Ligne = StrDup(30, "-")
        Builder.Append(Printer.PreparerLigne(Ligne, , , , Printer.Alignement.Centrer))

        '
        ' Détail du solde
        '
        If Not Champs(ChampsUtilsTicket.NOM).ToString.Trim.Equals(String.Empty) Then
            Ligne = Champs(ChampsUtilsTicket.NOM) &
                          " " & Champs(ChampsUtilsTicket.PRENOM)
            Builder.Append(Printer.PreparerLigne(Ligne, , Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))

            Ligne = Champs(ChampsUtilsTicket.Regime) &
                    "  " & Champs(ChampsUtilsTicket.DIVISION)
            Builder.Append(Printer.PreparerLigne(Ligne))

            Ligne = "Ancien Solde: " &
                    Champs(ChampsUtilsTicket.SoldeArgent) &
                    " (" & Champs(ChampsUtilsTicket.SoldePoints) & ")"
            Builder.Append(Printer.PreparerLigne(Ligne))

            Ligne = "Nouveau Solde: " &
                    Champs(ChampsUtilsTicket.NewSoldeArgent) &
                    " (" & Champs(ChampsUtilsTicket.NewSoldePoints) & ")"
            Builder.Append(Printer.PreparerLigne(Ligne))


            ' SELF balances print only outside Mode.Solde. The old and new SELF pairs depend on
            ' separate keys, so either one can appear without the other.
            If Champs(ChampsUtilsTicket.Mode) <> Mode.Solde Then
                If Champs.ContainsKey(ChampsUtilsTicket.SoldeArgentSelf) Then
                    Ligne = "Ancien Solde (SELF): " &
                            Champs(ChampsUtilsTicket.SoldeArgentSelf) &
                            " (" & Champs(ChampsUtilsTicket.SoldeRepasSelf) & ")"
                    Builder.Append(Printer.PreparerLigne(Ligne))
                End If

                If Champs.ContainsKey(ChampsUtilsTicket.NewSoldeArgentSelf) Then
                    Ligne = "Nouveau Solde (SELF): " &
                            Champs(ChampsUtilsTicket.NewSoldeArgentSelf) &
                            " (" & Champs(ChampsUtilsTicket.NewSoldeRepasSelf) & ")"
                    Builder.Append(Printer.PreparerLigne(Ligne))
                End If
            End If

            ' POINT FIDELITE
            If Champs(ChampsUtilsTicket.InfosPointsFidelite) <> "" Then
                Ligne = Champs(ChampsUtilsTicket.InfosPointsFidelite)
                Builder.Append(Printer.PreparerLigne(Ligne))
            End If
        Else
            ' en mode solde pas d'infos personne
        End If

        ' The footer is printed only when PiedPerso is non-empty, preceded by a separator line and
        ' a blank line.
        If Not Champs(ChampsUtilsTicket.PiedPerso).ToString.Equals(String.Empty) Then
            ' Pied perso 
            Ligne = StrDup(30, "-")
            Builder.Append(Printer.PreparerLigne(Ligne, , , , Printer.Alignement.Centrer))

            Ligne = ""
            Builder.Append(Printer.PreparerLigne(Ligne))

            Ligne = Champs(ChampsUtilsTicket.PiedPerso)
            Builder.Append(Printer.PreparerLigne(Ligne))
        End If

        Ligne = ""
        Builder.Append(Printer.PreparerLigne(Ligne))

        ' The "ddd" day name follows the current culture, and the time is read again here and for
        ' each voucher.
        Ligne = "Le " & System.DateTime.Now.ToString("ddd dd/MM/yy HH:mm:ss")
        Builder.Append(Printer.PreparerLigne(Ligne))

        ' éventuellement les articles à emporter
        ' décompté des articles déjà réclamés
        If Detache AndAlso Not Champs(ChampsUtilsTicket.Duplicata) Then
            ' This pass reads every row, discount rows included, whereas Detache was set only from
            ' non-discount rows.
            For Each Row In DtTickets.Rows
                If Row("Article_Detache") Then
                    ' si article à emporter
                    Total = DtTickets.Select("Article_Id = " & Row("Article_Id") &
                                             " AND Article_Nb_Points < 0")

                    If Total.Length = 0 Then
                        ' pas d'article comptant pour points
                        ' à emporter : non cumulable avec article points
                        NbTickets = CType(Row("Nb_Article"),
                                          Integer)
                    Else
                        NbTickets = CType(Row("Nb_Article") - Total(0)("Nb_Article"), Integer)
                    End If

                    ' s'il y a des articles à emporter
                    If NbTickets > 0 Then
                        ' ajouter bon pour
                        Builder.Append(Printer.PreparerCoupure(Printer.CoupurePapier.Partiel))

                        Ligne = "Bon pour "
                        Builder.Append(Printer.PreparerLigne(Ligne))

                        Ligne = NbTickets & " " & Row("Article_Lib").ToString.ToUpper
                        Builder.Append(Printer.PreparerLigne(Ligne,
                                                             Printer.FontStyle.Gras,
                                                             Printer.FontTaille.Double))

                        Ligne = ""
                        Builder.Append(Printer.PreparerLigne(Ligne))

                        ' The voucher repeats the ticket number so it can be matched to its
                        ' ticket.
                        Ligne = "Le " & System.DateTime.Now.ToString("ddd dd/MM/yy HH:mm:ss") &
                                " - Ticket " & Champs(ChampsUtilsTicket.NumeroTicket)
                        Builder.Append(Printer.PreparerLigne(Ligne))
                    Else
                        ' rien
                    End If
                Else
                    ' ne pas répliquer le ticket
                End If
            Next
        End If

        ' couper papier
        Builder.Append(Printer.PreparerCoupure(Printer.CoupurePapier.Total))
        Return Builder.ToString
    End Function
End Class
