Imports System.ServiceProcess
Imports VELRELIA.Message
Imports VELRELIA.DataClass

Imports VELRELIA.Configuration

Imports VELRELIA.Ressources
Imports VELRELIA.Conversion.Convertion
Imports VELRELIA.DateTime.Convertion
Imports VELRELIA.Communication
Imports Infragistics.Win
Imports VELRELIA.Data
Imports VELRELIA.Protocole.Chariot
Imports VELRELIA.Communication.Serveur
Imports VELRELIA.Gestion
Imports VELRELIA.Graphisme.ToolBar
Imports Infragistics.Win.UltraWinEditors
Imports Infragistics.Win.UltraWinGrid
Imports System.Threading
Imports VELRELIA.Environnement
Imports VELRELIA.Specifications
Imports VELRELIA.Validation
Imports VELRELIA.EtatPrint.Script

Partial Public Class DataBase

    ''' <summary>
    ''' Returns True only when every statement, the commit and the close all succeed.
    ''' </summary>
    Private Shared Function UpgradeV31() As Boolean

        Dim Data As System.Data.DataSet
        Dim sSQL As String

        If Variables.BDD.Open() = False Then Return False
        ' If the transaction cannot start, the connection opened on the previous line is closed
        ' before returning False.
        If Variables.BDD.BeginTransaction(False) = False Then Variables.BDD.Close() : Return False

        Data = New System.Data.DataSet

        ' Checks whether user group 1 already holds the ConsulterArchive right, passing the enum
        ' as its integer value; the result lands in the "Droit" table of the DataSet.
        sSQL = "SELECT DroitGroupe_Id FROM TSF_DroitGroupe WHERE GroupeUser_Id = 1 AND DroitGroupe_Droit_Soft = " & CType(GroupeDroit.ConsulterArchive, Integer)
        If Variables.BDD.ExecuteSelect(sSQL, "Droit", Data, False) = False Then Return False
        ' Inserts only when no row was found, so a repeated run does not add a second copy of the
        ' right; the new id comes from NextId('TSF_DroitGroupe') and the access type is
        ' GroupeType.Tout.
        If Data.Tables("Droit").Rows.Count = 0 Then
            sSQL = "  INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) "
            sSQL += "    VALUES (NextId('TSF_DroitGroupe'), 1, " & CType(GroupeDroit.ConsulterArchive, Integer) & ", " & CType(GroupeType.Tout, Integer) & ", Null ); " & vbNewLine

            If Variables.BDD.ExecuteInsert(sSQL, False) = False Then Return False
        End If

        ' The view is dropped and then recreated in the same batch, together with the change of
        ' owner.
        sSQL = " DROP VIEW cjself;" & vbNewLine
        sSQL &= " CREATE OR REPLACE VIEW cjself AS "
        sSQL &= " SELECT tsf_jet.jet_id, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, "
        sSQL &= "   tsf_jet.jet_utilisateur, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_quota.quota_qte, tsc_tarif.tarif_num_tarif, "
        sSQL &= "   tsc_tarif.tarif_lib, tsc_prix.prix_montant, tsf_quota.quota_usage"
        sSQL &= " FROM tsf_jet"
        sSQL &= "   JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        sSQL &= "   JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        sSQL &= "   JOIN tsc_tarif ON tsf_jet.tarif_id = tsc_tarif.tarif_id"
        sSQL &= "   JOIN tsf_quota ON tsf_jet.jet_id = tsf_quota.jet_id"
        ' Every join is an inner join, so a jet with no distributor, tariff, quota or matching
        ' price is left out of the view. A jet yields one row per quota whose usage and borne
        ' match a price of its tariff, so two matching quota rows give two rows.
        sSQL &= "   JOIN tsc_prix ON tsc_tarif.tarif_id = tsc_prix.tarif_id AND tsf_quota.quota_usage = tsc_prix.prix_usage AND tsf_quota.quota_borne = tsc_prix.prix_borne;"
        sSQL &= " ALTER TABLE cjself OWNER TO postgres;" & vbNewLine

        If Variables.BDD.ExecuteCommand(sSQL, False) = False Then Return False

        ' Each row records that an establishment closed a period, with the user and the time. The
        ' composite primary key allows one closure per establishment and period, and deleting or
        ' renumbering either parent cascades to it.
        sSQL = "  CREATE TABLE drc_cloture"
        sSQL &= " ("
        sSQL &= "   etab_id numeric NOT NULL, "
        sSQL &= "   periode_id numeric NOT NULL, "
        sSQL &= "   cloture_user varchar(20) NOT NULL, "
        sSQL &= "   cloture_date timestamp NOT NULL, "
        sSQL &= "   CONSTRAINT pk_drc_cloture PRIMARY KEY (etab_id, periode_id),"
        sSQL &= "   CONSTRAINT fk_drc_cloture_tsf_etab FOREIGN KEY (etab_id)"
        sSQL &= "       REFERENCES tsf_etab (etab_id) MATCH SIMPLE"
        sSQL &= "       ON UPDATE CASCADE ON DELETE CASCADE,"
        sSQL &= "   CONSTRAINT fk_drc_cloture_tsc_periode FOREIGN KEY (periode_id)"
        sSQL &= "       REFERENCES tsc_periode (periode_id) MATCH SIMPLE"
        sSQL &= "       ON UPDATE CASCADE ON DELETE CASCADE"
        sSQL &= " ) WITH OIDS;" & vbNewLine
        sSQL &= " ALTER TABLE drc_cloture OWNER TO postgres;" & vbNewLine
        sSQL &= " COMMENT ON COLUMN drc_cloture.etab_id IS 'Id de l etablissement';" & vbNewLine
        sSQL &= " COMMENT ON COLUMN drc_cloture.periode_id IS 'Id de la periode';" & vbNewLine
        sSQL &= " COMMENT ON COLUMN drc_cloture.cloture_user IS 'Nom de l utilisateur ayant demande cette cloture';" & vbNewLine
        sSQL &= " COMMENT ON COLUMN drc_cloture.cloture_date IS 'Date de la cloture';" & vbNewLine
        sSQL &= " CREATE UNIQUE INDEX drc_cloture_pk ON drc_cloture USING btree (etab_id, periode_id);" & vbNewLine
        sSQL &= " CREATE INDEX drc_cloture_fk ON tsc_periode USING btree (periode_id);" & vbNewLine
        sSQL &= " CREATE INDEX drc_cloture_fk2 ON tsf_etab USING btree (etab_id);" & vbNewLine

        If Variables.BDD.ExecuteCommand(sSQL, False) = False Then Return False

        ' The function builds a candidate password from the first letter of Hote_Elenom, then the
        ' first letter of Hote_Elepre, then the card number. For example, Elenom "Martin", Elepre
        ' "Anne" and card 1234 give "MA1234".
        sSQL = " CREATE OR REPLACE FUNCTION getvalidepwd(numeric)" & vbNewLine
        sSQL &= " RETURNS character varying AS" & vbNewLine
        sSQL &= "   $BODY$DECLARE" & vbNewLine
        sSQL &= "   iNumAleatoire integer;" & vbNewLine
        sSQL &= "   sPassWord varchar;" & vbNewLine
        sSQL &= "   _Hote_Id ALIAS FOR $1;" & vbNewLine
        sSQL &= "   Hote TSF_Hote%ROWTYPE;" & vbNewLine
        sSQL &= "   Result varchar;" & vbNewLine
        sSQL &= "   sPrenomNom Varchar;" & vbNewLine
        sSQL &= " BEGIN" & vbNewLine
        sSQL &= " -- Fonction qui renvoi un mot de passe valide en fonction Hote_Id" & vbNewLine
        sSQL &= " -- Le mot de passe sera la 1ère lettre du prénom + 1ère lettre du nom + Numéro de carte" & vbNewLine
        sSQL &= " -- Si le numéro de carte = 0, un numéro aléatoire est généré (1 < num  < 60000)" & vbNewLine
        sSQL &= " -- Mot de passe  = [H]ote_Elepre[H]ote_Elenom[Hote_Carte]" & vbNewLine
        sSQL &= " --Génère un numéro aléatoire" & vbNewLine
        ' trunc(random()*60000) gives an integer from 0 to 59999. It is used as the suffix when
        ' Hote_Carte is 0.
        sSQL &= " SELECT trunc(random()*60000) into iNumAleatoire;" & vbNewLine
        sSQL &= " --Récupération de la ligne hote" & vbNewLine

        sSQL &= " SELECT * INTO Hote FROM TSF_Hote WHERE Hote_Id = _Hote_Id;" & vbNewLine
        sSQL &= " sPrenomNom := Substring(Hote.Hote_Elenom,1,1) || Substring(Hote.Hote_Elepre,1,1);" & vbNewLine
        sSQL &= " -- Ajout d'un numéro aléatoire si pas de numéro de carte" & vbNewLine
        sSQL &= " If Hote.Hote_Carte = 0 Then" & vbNewLine
        sSQL &= "   sPassWord := sPrenomNom || iNumAleatoire::varchar;" & vbNewLine
        sSQL &= " Else" & vbNewLine
        sSQL &= "   sPassWord := sPrenomNom || Hote.Hote_Carte::VarChar;" & vbNewLine
        sSQL &= " END IF;" & vbNewLine
        ' If another host already has the candidate password, a new random suffix replaces the
        ' card number and the check repeats. The loop exits only when the candidate is unused.
        sSQL &= " LOOP" & vbNewLine
        sSQL &= "   --Test si le mot de passe n'est pas déjà attribué" & vbNewLine
        sSQL &= "   SELECT Hote_Pwd INTO Result FROM TSF_Hote WHERE Hote_Pwd = sPassWord;" & vbNewLine
        sSQL &= "   --Sortie si mot de passe non attribué" & vbNewLine
        sSQL &= "   EXIT WHEN Result IS NULL;" & vbNewLine
        sSQL &= "   --Regénère un numéro aléatoire" & vbNewLine
        sSQL &= "   SELECT trunc(random()*60000) into iNumAleatoire;" & vbNewLine
        sSQL &= "   sPassWord := sPrenomNom || iNumAleatoire::VarChar;" & vbNewLine
        sSQL &= " END LOOP;" & vbNewLine
        sSQL &= " RETURN sPassWord;" & vbNewLine
        sSQL &= " END;$BODY$" & vbNewLine
        sSQL &= " LANGUAGE 'plpgsql' VOLATILE;" & vbNewLine
        sSQL &= " ALTER FUNCTION getvalidepwd(numeric) OWNER TO postgres;"

        If Variables.BDD.ExecuteUpdate(sSQL, False) = False Then Return False

        ' The version marker is updated inside the same transaction, so it is committed only
        ' together with the schema changes above.
        sSQL = "UPDATE ZZZ_Parametre "
        sSQL &= " SET "
        sSQL &= vbTab & "Parametre_Valeur = '31' "
        sSQL &= "WHERE Parametre_Nom = 'VersionBDD' "

        If Variables.BDD.ExecuteUpdate(sSQL, False) = False Then Return False

        ' The commit must come before the close; otherwise the upgrade would not be kept.
        If Variables.BDD.CommitTransaction() = False Then Return False
        If Variables.BDD.Close() = False Then Return False

        Return True
    End Function

End Class
