' Row objects of the configuration caches of Variables (missing framework namespace
' VELRELIA.DataClass). Each public field is named as its table column, so that GlobalInit fills
' them by name; a NULL column leaves the field at its default.
Namespace Global.VELRELIA.DataClass

    ''' <summary>General configuration (ZZZ_Config): meal windows and week rotation.</summary>
    Public Class ZZZ_Config
        Public Config_Pdj_Use, Config_Coll_Use, Config_Dej_Use, Config_Gout_Use, Config_Din_Use, Config_Extra_Use As Boolean
        Public Config_Pdj_Debut, Config_Pdj_Fin, Config_Coll_Debut, Config_Coll_Fin, Config_Dej_Debut, Config_Dej_Fin As Date
        Public Config_Gout_Debut, Config_Gout_Fin, Config_Din_Debut, Config_Din_Fin As Date
        Public Config_Semaine_Actuel, Config_Semaine_Changement, Config_Nb_Semaine As Integer
    End Class

    ''' <summary>Application (TSF_Appli); active once an activation code is stored in Appli_Azip.</summary>
    Public Class TSF_Appli
        Public Appli_Lib As String = ""
        Public Appli_Nb_Bornes_Used As Integer
        Public Appli_Azip As String = ""

        Public ReadOnly Property IsActivate As Boolean
            Get
                Return Not String.IsNullOrEmpty(Appli_Azip)
            End Get
        End Property
    End Class

    ''' <summary>Self-service rules of an establishment (TSF_ExploitSelf).</summary>
    Public Class TSF_ExploitSelf
        Public ExploitSelf_Autorisations As Integer
        Public ExploitSelf_NbRepasNeg_Elv, ExploitSelf_NbRepasNeg_Com, ExploitSelf_NbRepasNeg_Stg As Integer
        Public ExploitSelf_NbMulti_Elv_Arg, ExploitSelf_NbMulti_Elv_For As Integer
        Public ExploitSelf_NbMulti_Com_Arg, ExploitSelf_NbMulti_Com_For As Integer
        Public ExploitSelf_NbMulti_Stg_Arg, ExploitSelf_NbMulti_Stg_For As Integer
    End Class

    ''' <summary>Booking configuration of an establishment (RSV_Config); bit masks per usage.</summary>
    Public Class RSV_Config
        Public Config_Active As Integer
        Public Config_Conf_Elv, Config_Conf_Com, Config_Conf_Stg As Integer
    End Class

    ''' <summary>Named parameter (ZZZ_Parametre).</summary>
    Public Class ZZZ_Parametre
        Public Parametre_Valeur As String = ""
    End Class

    ''' <summary>Establishment (TSF_EtabConfig joined with TSF_Etab, TSF_EtabInfos, INT_EtabEspaceNum).</summary>
    Public Class TSF_EtabConfig
        Public Etab_Id As Long
        Public Etab_Nom As String = ""
        Public EtabInfos_Code_2p5 As String = ""
        Public EtabInfos_Cp As String = ""
        Public EtabInfos_Num_Etab As String = ""
        Public EtabConfig_J_Ouvres As Integer
        Public EtabConfig_Look_Vacances As Boolean
        Public EtabEspaceNum_Login As String = ""
        Public EtabEspaceNum_Pwd As String = ""
        Public EtabEspaceNum_AutorisePaiement, EtabEspaceNum_AuroriseReserv, EtabEspaceNum_AuroriseCafeteria As Boolean
    End Class

    ''' <summary>Cafeteria configuration (CFT_Config); no column is read by the library.</summary>
    Public Class CFT_Config
    End Class

    ''' <summary>Answer of a write to the TeamBox web service: {"resultat": "OK"|"ERREUR", "value": id}.</summary>
    Public Class Resultat
        Public Const ERREUR As String = "ERREUR"
        Public resultat As String
        Public value As Integer
    End Class

    ''' <summary>Labels of the terminals (TSF_Borne: Appli_Id, Borne_Num, Borne_Lib), read once.</summary>
    Public Class LibBorne
        Public Enum TypeAffichage
            LibSeul
        End Enum

        Private ReadOnly _Libelles As New Dictionary(Of String, String)

        Public Sub New()
            Dim ds As New DataSet
            If Not VELRELIA.Global.Variables.BDD.ExecuteSelect("SELECT Appli_Id, Borne_Num, Borne_Lib FROM TSF_Borne", "Borne", ds) Then Throw New Exception(VELRELIA.Global.Variables.BDD.ErrorMessage)
            For Each dr As DataRow In ds.Tables("Borne").Rows
                _Libelles(dr("Appli_Id") & "/" & dr("Borne_Num")) = If(IsDBNull(dr("Borne_Lib")), "", CStr(dr("Borne_Lib")))
            Next
        End Sub

        ''' <summary>Label of terminal borne of the application, "" when it has none.</summary>
        Public Function GetLibBorne(ByVal appli As VELRELIA.Global.Appli, ByVal borne As Integer, Optional ByVal affichage As TypeAffichage = TypeAffichage.LibSeul) As String
            Dim sLib As String = ""
            _Libelles.TryGetValue(CInt(appli) & "/" & borne, sLib)
            Return sLib
        End Function
    End Class

End Namespace
