Imports VELRELIA.Global

Module Program
    ' Usage: GlobalExample.exe CONFIGDIR DINER [HH:mm]. Opens the database named in CONFIGDIR/TS.CFG, checks that diner DINER
    ' may eat the meal of this hour (or of HH:mm today) at self-service terminal 1 of establishment 1 and, if so, records the
    ' passage on his account.
    Sub Main(args As String())
        Variables._ConfigDir = args(0)
        If Not GlobalInit.InitConnexionBDD() Then Console.WriteLine(Variables.BDD.ErrorMessage) : Return
        Dim hote = CInt(args(1)), etab = 1, borne = 1, maintenant = If(args.Length > 2, Date.Today + TimeSpan.Parse(args(2)), Now), repas = Resto.GetRepas(Appli.Self, maintenant)
        Dim typeHote, mode, cpt4, cpt7, numTarif, prix As Integer, libTarif As String = ""
        Data.GetHoteElecomMode(hote, typeHote, mode)
        If Not Data.IsAccesPermis(hote, typeHote, etab, maintenant, Appli.Self, repas, borne, True) Then Console.Write(Variables.Rapport.Text) : Return

        Resto.GetCompteSelf(typeHote, etab, cpt4, cpt7)
        Data.GetTarif(hote, Appli.Self, repas, borne, numTarif, libTarif, prix)
        prix = Resto.GetPrixRepas(hote, Appli.Self, repas, borne, maintenant)
        Dim solde = Journal.GetSolde(hote, maintenant)
        Variables.BDD.BeginTransaction()
        If Resto.SavePassageSelf(hote, Acte.Self, repas, prix, maintenant, mode, 0, borne, cpt4, cpt7, solde, numTarif, libTarif, 0, "", False, Utils.GetNumSerie().ToString) Then
            Variables.BDD.CommitTransaction()
            Console.WriteLine("{0} {1:t}: passage recorded, price {2}, balance before {3}", repas, maintenant, prix, solde)
        Else
            Variables.BDD.RollbackTransaction()
        End If
    End Sub
End Module
