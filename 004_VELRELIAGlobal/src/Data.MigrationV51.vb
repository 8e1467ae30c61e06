' Two one-time V5.1 migration steps, each a shared Boolean function so a caller can stop the
' upgrade at the first False. The first fills the account-keeping establishment table from a fixed
' list, one insert per entry, and stops at the first insert that fails. The second creates one
' TSC_HoteSepa row per host by copying host ids, adds an id counter for that new table based on
' the host table's counter, then gives a RUM to each host with a debit-authorised row in
' TSC_HoteRib. The second step's later queries read rows written by its first statement, so its
' statements must run in the order shown. Neither method undoes work already done when a later
' step fails.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb

Partial Public Class Data


#Region "Operations BDD"

#Region "Fonctions Instancies pour chaque version"

#Region "V5.1"

    ''' <summary>
    ''' Mises à jour lors du passage en Sepa
    ''' </summary>
    Public Shared Function V51_RemplirTableEtabTeneurCompte() As Boolean
        ' Each entry goes through V51_InsererEtabTeneurCompte with four strings: a display name,
        ' an account string in hyphen-separated groups, a code shared by a whole block of entries,
        ' and a seven-character code. The first False result returns False at once, so later
        ' entries are never tried, and this method does nothing to remove the entries already
        ' inserted.
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'AIN", "FR35-3000-1002-24A0-1400-0000-024", "BDFEFRPPCCT", "0010000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'AISNE", "FR97-3000-1004-55A0-2400-0000-002", "BDFEFRPPCCT", "0020000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'ALLIER", "FR96-3000-1005-78A0-3400-0000-048", "BDFEFRPPCCT", "0030000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES ALPES-DE-HAUTE-PROVENCE", "FR87-3000-1003-27A0-4400-0000-078", "BDFEFRPPCCT", "0040000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES HAUTES-ALPES", "FR13-3000-1004-08A0-5400-0000-075", "BDFEFRPPCCT", "0050000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES ALPES-MARITIMES", "FR58-3000-1005-96A0-6400-0000-019", "BDFEFRPPCCT", "0060000") Then Return False
        ' Secondary entries come right after the entry whose fourth argument they share a prefix
        ' with, e.g. "0061000" follows "0060000". The list stays in ascending order of that code
        ' up to "0951000".
        If Not V51_InsererEtabTeneurCompte("RF DE GRASSE", "FR58-3000-1005-96B0-6000-0000-008", "BDFEFRPPCCT", "0061000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'ARDÈCHE", "FR52-3000-1006-55A0-7400-0000-055", "BDFEFRPPCCT", "0070000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES ARDENNES", "FR38-3000-1005-34A0-8400-0000-075", "BDFEFRPPCCT", "0080000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'ARIÈGE", "FR06-3000-1003-96A0-9400-0000-059", "BDFEFRPPCCT", "0090000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'AUBE", "FR41-3000-1008-44A1-0400-0000-080", "BDFEFRPPCCT", "0100000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'AUDE", "FR30-3000-1002-57A1-1400-0000-009", "BDFEFRPPCCT", "0110000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'AVEYRON", "FR13-3000-1006-99A1-2400-0000-023", "BDFEFRPPCCT", "0120000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DES BOUCHES-DU-RHÔNE", "FR09-3000-1005-12A1-3400-0000-063", "BDFEFRPPCCT", "0130000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE AIX-EN-PROVENCE", "FR88-3000-1001-07B1-3100-0000-079", "BDFEFRPPCCT", "0131000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE ARLES", "FR79-3000-1001-47B1-3300-0000-090", "BDFEFRPPCCT", "0132000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU CALVADOS", "FR79-3000-1002-44A1-4400-0000-057", "BDFEFRPPCCT", "0140000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU CANTAL", "FR71-3000-1001-61A1-5400-0000-089", "BDFEFRPPCCT", "0150000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE CHARENTE", "FR20-3000-1001-29A1-6400-0000-035", "BDFEFRPPCCT", "0160000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE CHARENTE-MARITIME", "FR43-3000-1006-95A1-7400-0000-032", "BDFEFRPPCCT", "0170000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU CHER", "FR20-3000-1002-26A1-8400-0000-034", "BDFEFRPPCCT", "0180000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE CORRÈZE", "FR26-3000-1008-46A1-9400-0000-094", "BDFEFRPPCCT", "0190000") Then Return False
        ' Several names use the typographic apostrophe ’ rather than the plain ', as here. Both
        ' kinds are passed exactly as written, so the stored text differs from the same name typed
        ' with a plain apostrophe.
        If Not V51_InsererEtabTeneurCompte("DRFiP DE CÔTE D’OR", "FR83-3000-1003-34A2-1400-0000-013", "BDFEFRPPCCT", "0210000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE CÔTES-D’ARMOR", "FR61-3000-1007-12A2-2400-0000-017", "BDFEFRPPCCT", "0220000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA CREUSE", "FR05-3000-1004-22A2-3400-0000-050", "BDFEFRPPCCT", "0230000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA DORDOGNE", "FR42-3000-1006-24A2-4400-0000-075", "BDFEFRPPCCT", "0240000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU DOUBS", "FR21-3000-1002-00A2-5400-0000-081", "BDFEFRPPCCT", "0250000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA DRÔME", "FR37-3000-1008-51A2-6400-0000-064", "BDFEFRPPCCT", "0260000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'EURE", "FR59-3000-1003-76A2-7400-0000-059", "BDFEFRPPCCT", "0270000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'EURE-ET-LOIR", "FR70-3000-1002-84A2-8400-0000-032", "BDFEFRPPCCT", "0280000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU FINISTERE", "FR05-3000-1002-28A2-9400-0000-047", "BDFEFRPPCCT", "0290000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE QUIMPER", "FR33-3000-1006-64B2-9100-0000-058", "BDFEFRPPCCT", "0292000") Then Return False
        ' The fourth argument is not always numeric: here and on the next line it contains a
        ' letter. It has to stay a string, because converting these codes to numbers would fail on
        ' these two entries.
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA CORSE-DU-SUD", "FR62-3000-1001-09A2-A400-0000-090", "BDFEFRPPCCT", "02A0000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA HAUTE-CORSE", "FR83-3000-1001-74A2-B400-0000-036", "BDFEFRPPCCT", "02B0000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU GARD", "FR28-3000-1006-00A3-0400-0000-044", "BDFEFRPPCCT", "0300000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA HAUTE-GARONNE", "FR75-3000-1008-33A3-1400-0000-089", "BDFEFRPPCCT", "0310000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU GERS", "FR45-3000-1001-58A3-2400-0000-077", "BDFEFRPPCCT", "0320000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA GIRONDE", "FR54-3000-1002-15A3-3400-0000-046", "BDFEFRPPCCT", "0330000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE L'HÉRAULT", "FR44-3000-1005-72A3-4400-0000-074", "BDFEFRPPCCT", "0340000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE L'ILLE-ET-VILAINE", "FR92-3000-1006-82A3-5400-0000-024", "BDFEFRPPCCT", "0350000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'INDRE", "FR55-3000-1002-86A3-6400-0000-095", "BDFEFRPPCCT", "0360000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'INDRE-ET-LOIRE", "FR30-3000-1008-39A3-7400-0000-093", "BDFEFRPPCCT", "0370000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'ISÈRE", "FR76-3000-1004-19A3-8400-0000-039", "BDFEFRPPCCT", "0380000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE VIENNE", "FR21-3000-1008-79B3-8100-0000-078", "BDFEFRPPCCT", "0381000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU JURA", "FR10-3000-1004-86A3-9400-0000-052", "BDFEFRPPCCT", "0390000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES LANDES", "FR82-3000-1005-54A4-0400-0000-050", "BDFEFRPPCCT", "0400000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU LOIR-ET-CHER", "FR58-3000-1002-08A4-1400-0000-050", "BDFEFRPPCCT", "0410000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA LOIRE", "FR79-3000-1007-29A4-2400-0000-043", "BDFEFRPPCCT", "0420000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE ROANNE", "FR47-3000-1006-88B4-2000-0000-065", "BDFEFRPPCCT", "0422000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA HAUTE-LOIRE", "FR48-3000-1006-62A4-3400-0000-029", "BDFEFRPPCCT", "0430000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA LOIRE-ATLANTIQUE", "FR62-3000-1005-89A4-4400-0000-008", "BDFEFRPPCCT", "0440000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE SAINT-NAZAIRE", "FR52-3000-1007-52B4-4000-0000-074", "BDFEFRPPCCT", "0441000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU LOIRET", "FR61-3000-1006-15A4-5400-0000-054", "BDFEFRPPCCT", "0450000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU LOT", "FR64-3000-1002-46A4-6400-0000-011", "BDFEFRPPCCT", "0460000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU LOT-ET-GARONNE", "FR21-3000-1001-03A4-7400-0000-070", "BDFEFRPPCCT", "0470000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA LOZÈRE", "FR42-3000-1005-27A4-8400-0000-063", "BDFEFRPPCCT", "0480000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU MAINE-ET-LOIRE", "FR35-3000-1001-27A4-9400-0000-097", "BDFEFRPPCCT", "0490000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA MANCHE", "FR56-3000-1007-45A5-0400-0000-090", "BDFEFRPPCCT", "0500000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA MARNE", "FR74-3000-1002-77A5-1400-0000-077", "BDFEFRPPCCT", "0510000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE REIMS", "FR14-3000-1006-73B5-1100-0000-009", "BDFEFRPPCCT", "0512000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA HAUTE-MARNE", "FR36-3000-1002-95A5-2400-0000-049", "BDFEFRPPCCT", "0520000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA MAYENNE", "FR67-3000-1004-59A5-3400-0000-062", "BDFEFRPPCCT", "0530000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA MEURTHE-ET-MOSELLE", "FR10-3000-1005-83A5-4400-0000-093", "BDFEFRPPCCT", "0540000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA MEUSE", "FR37-3000-1001-72A5-5400-0000-001", "BDFEFRPPCCT", "0550000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU MORBIHAN", "FR74-3000-1008-59A5-6400-0000-026", "BDFEFRPPCCT", "0560000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA MOSELLE", "FR27-3000-1005-29A5-7400-0000-077", "BDFEFRPPCCT", "0570000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE SARREGUEMINES", "FR81-3000-1007-74B5-7000-0000-077", "BDFEFRPPCCT", "0571000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA NIÈVRE", "FR73-3000-1005-94A5-8400-0000-023", "BDFEFRPPCCT", "0580000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU NORD", "FR48-3000-1004-68A5-9400-0000-021", "BDFEFRPPCCT", "0590000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE DOUAI", "FR49-3000-1003-45B5-9400-0000-070", "BDFEFRPPCCT", "0593000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE DUNKERQUE", "FR26-3000-1003-61B5-9500-0000-087", "BDFEFRPPCCT", "0594000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE VALENCIENNES", "FR07-3000-1008-55B5-9700-0000-078", "BDFEFRPPCCT", "0595000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'OISE", "FR85-3000-1001-85A6-0400-0000-046", "BDFEFRPPCCT", "0600000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'ORNE", "FR54-3000-1001-18A6-1400-0000-032", "BDFEFRPPCCT", "0610000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU PAS-DE-CALAIS", "FR90-3000-1001-52A6-2400-0000-055", "BDFEFRPPCCT", "0620000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE BOULOGNE-SUR-MER", "FR50-3000-1002-22B6-2300-0000-056", "BDFEFRPPCCT", "0622000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU PUY-DE-DOME", "FR88-3000-1003-01A6-3400-0000-002", "BDFEFRPPCCT", "0630000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES PYRÉNÉES-ATLANTIQUES", "FR57-3000-1006-22A6-4400-0000-085", "BDFEFRPPCCT", "0640000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES HAUTES-PYRÉNÉES", "FR46-3000-1008-11A6-5400-0000-014", "BDFEFRPPCCT", "0650000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES PYRÉNÉES-ORIENTALES", "FR38-3000-1006-31A6-6400-0000-046", "BDFEFRPPCCT", "0660000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU BAS-RHIN", "FR35-3000-1008-06A6-7400-0000-088", "BDFEFRPPCCT", "0670000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE HAGUENAU", "FR72-3000-1004-26B6-7000-0000-054", "BDFEFRPPCCT", "0671000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU HAUT-RHIN", "FR43-3000-1003-07A6-8400-0000-055", "BDFEFRPPCCT", "0680000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE MULHOUSE", "FR25-3000-1005-81B6-8000-0000-008", "BDFEFRPPCCT", "0681000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DU RHÔNE", "FR73-3000-1004-97A6-9400-0000-066", "BDFEFRPPCCT", "0690000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA HAUTE-SAÔNE", "FR81-3000-1008-71A7-0400-0000-033", "BDFEFRPPCCT", "0700000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA SAÔNE-ET-LOIRE", "FR58-3000-1004-99A7-1400-0000-035", "BDFEFRPPCCT", "0710000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA SARTHE", "FR28-3000-1005-03A7-2400-0000-023", "BDFEFRPPCCT", "0720000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA SAVOIE", "FR59-3000-1002-79A7-3400-0000-036", "BDFEFRPPCCT", "0730000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA HAUTE-SAVOIE", "FR16-3000-1001-36A7-4400-0000-095", "BDFEFRPPCCT", "0740000") Then Return False
        ' The account strings do not all follow one shape: here the third group has U where the
        ' departmental entries have A or B, and the next line has W. This method does no format
        ' check and passes each string unchanged.
        If Not V51_InsererEtabTeneurCompte("RECETTE GÉNÉRALE DES FINANCES DE PARIS", "FR13-3000-1000-64U7-5400-0000-006", "BDFEFRPPCCT", "0750000") Then Return False
        If Not V51_InsererEtabTeneurCompte("TG DE L’ASS. PUB. DES HÔPITAUX DE PARIS", "FR13-3000-1000-64W7-5400-0000-003", "BDFEFRPPCCT", "0753000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA SEINE-MARITIME", "FR50-3000-1007-07A7-6400-0000-065", "BDFEFRPPCCT", "0760000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE LE HAVRE", "FR57-3000-1004-28B7-6300-0000-063", "BDFEFRPPCCT", "0762000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA SEINE-ET-MARNE", "FR57-3000-1005-25A7-7400-0000-030", "BDFEFRPPCCT", "0770000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE MEAUX", "FR72-3000-1005-23B7-7100-0000-015", "BDFEFRPPCCT", "0772000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES YVELINES", "FR70-3000-1008-66A7-8400-0000-007", "BDFEFRPPCCT", "0780000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE POISSY VAL-DE-SEINE", "FR70-3000-1008-66B7-8000-0000-093", "BDFEFRPPCCT", "0781000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES DEUX-SÈVRES", "FR13-3000-1006-02A7-9400-0000-038", "BDFEFRPPCCT", "0790000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA SOMME", "FR65-3000-1001-23A8-0400-0000-093", "BDFEFRPPCCT", "0800000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU TARN", "FR69-3000-1001-16A8-1400-0000-052", "BDFEFRPPCCT", "0810000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU TARN-ET-GARONNE", "FR86-3000-1005-47A8-2400-0000-037", "BDFEFRPPCCT", "0820000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU VAR", "FR90-3000-1008-31A8-3400-0000-093", "BDFEFRPPCCT", "0830000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE DRAGUIGNAN", "FR45-3000-1003-52B8-3000-0000-089", "BDFEFRPPCCT", "0831000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU VAUCLUSE", "FR11-3000-1001-69A8-4400-0000-080", "BDFEFRPPCCT", "0840000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA VENDÉE", "FR28-3000-1006-97A8-5400-0000-065", "BDFEFRPPCCT", "0850000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA VIENNE", "FR75-3000-1006-39A8-6400-0000-013", "BDFEFRPPCCT", "0860000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA HAUTE-VIENNE", "FR44-3000-1004-75A8-7400-0000-096", "BDFEFRPPCCT", "0870000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES VOSGES", "FR89-3000-1003-72A8-8400-0000-040", "BDFEFRPPCCT", "0880000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'YONNE", "FR26-3000-1001-67A8-9400-0000-059", "BDFEFRPPCCT", "0890000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU TERRITOIRE DE BELFORT", "FR55-3000-1001-89A9-0400-0000-068", "BDFEFRPPCCT", "0900000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE L'ESSONNE", "FR54-3000-1003-12A9-1400-0000-017", "BDFEFRPPCCT", "0910000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DES HAUTS-DE-SEINE", "FR30-3000-1009-36A9-2400-0000-017", "BDFEFRPPCCT", "0920000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DE LA SEINE-SAINT-DENIS", "FR45-3000-1009-34A9-3400-0000-095", "BDFEFRPPCCT", "0930000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE SAINT-DENIS", "FR16-3000-1007-18B9-3000-0000-026", "BDFEFRPPCCT", "0931000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU VAL-DE-MARNE", "FR05-3000-1009-07A9-4400-0000-063", "BDFEFRPPCCT", "0940000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE NOGENT-SUR-MARNE", "FR11-3000-1009-45B9-4000-0000-064", "BDFEFRPPCCT", "0941000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DDFiP DU VAL-D’OISE", "FR82-3000-1006-51A9-5400-0000-071", "BDFEFRPPCCT", "0950000") Then Return False
        If Not V51_InsererEtabTeneurCompte("RF DE SARCELLES", "FR82-3000-1006-51B9-5000-0000-060", "BDFEFRPPCCT", "0951000") Then Return False

        ' These two entries break the ascending order of the fourth argument: "9300000" and
        ' "0756000" come after the departmental block instead of in sequence. Because each is a
        ' separate insert, their position only matters for which rows exist when a failure stops
        ' the run partway.
        If Not V51_InsererEtabTeneurCompte("TG POUR L’ETRANGER (Nantes)", "FR88-3000-1005-89A4-4B00-0000-076", "BDFEFRPPCCT", "9300000") Then Return False
        If Not V51_InsererEtabTeneurCompte("AG. COMPT. DES SVC. INDUS. DE L’ARMEMENT", "FR13-3000-1000-64Y7-5400-0000-097", "BDFEFRPPCCT", "0756000") Then Return False

        ' From here the third argument changes from "BDFEFRPPCCT" to "IDDOFRP1XXX", and the
        ' account strings use a different second group. The last entry, "1430000", does not follow
        ' the "10x0000" step of the four entries before it.
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA GUADELOUPE", "FR07-4515-9000-021A-0400-0000-017", "IDDOFRP1XXX", "1010000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA GUYANE", "FR64-4515-9000-042A-0400-0000-034", "IDDOFRP1XXX", "1020000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA MARTINIQUE", "FR80-4515-9000-053A-0400-0000-066", "IDDOFRP1XXX", "1030000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA REUNION", "FR21-4515-9000-067A-0400-0000-045", "IDDOFRP1XXX", "1040000") Then Return False
        If Not V51_InsererEtabTeneurCompte("SAINT-PIERRE ET MIQUELON", "FR37-4515-9000-078A-0400-0000-077", "IDDOFRP1XXX", "1050000") Then Return False
        If Not V51_InsererEtabTeneurCompte("DRFiP DE LA MAYOTTE", "FR81-4515-9000-084A-0400-0000-068", "IDDOFRP1XXX", "1430000") Then Return False
        ' Reached only when every listed insert reported success.
        Return True

    End Function

    ''' <summary>
    ''' Création des identifiants SEPA pour tous les hôtes déjà prélevables par LCR
    ''' </summary>
    Public Shared Function V51_RemplirTableHoteSepa() As Boolean

        ' L'identifiant SEPA est remplacé par l'identifiant de l'hote dans l'exportation
        Dim SQL As String

        'Mettre à jour l'identifiant secondaire pour tous les dossiers existants
        SQL = "  INSERT INTO TSC_HoteSepa (HoteSepa_Id, Hote_Id) "
        ' Each host id is written into both HoteSepa_Id and Hote_Id, so every host present at
        ' migration time gets a SEPA id equal to its host id. For example, host 42 gets the
        ' TSC_HoteSepa row (42, 42). The join further down depends on these rows being present.
        SQL += "   SELECT Hote_Id, Hote_Id FROM TSF_Hote"
        ' If the insert fails, the database error text is shown in a modal error box titled with
        ' the product name, and the method returns. Nothing after this point runs, so no counter
        ' row and no RUM are created.
        If Not BDD.ExecuteInsert(SQL, False) Then
            System.Windows.Forms.MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim rsNextId As New DataSet
        ' Reads the next-id counter that ZZZ_ServeurId holds for TSF_Hote. The result table is
        ' named "NextId" so it can be read back from rsNextId.Tables below.
        SQL = "  SELECT ServeurId_Prochain_Id FROM ZZZ_ServeurId "
        SQL += " WHERE ServeurId_Nom_Table = 'TSF_Hote' "
        If Not BDD.ExecuteSelect(SQL, "NextId", rsNextId, False) Then
            System.Windows.Forms.MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The TSC_HoteSepa counter is created only when exactly one TSF_Hote counter row exists
        ' and its value is not null. With zero rows, several rows or a null value, this step is
        ' skipped without any message and the method goes on to the RUM assignment.
        If rsNextId.Tables("NextId").Rows.Count = 1 Then
            If Not IsDBNull(rsNextId.Tables("NextId").Rows(0)("ServeurId_Prochain_Id")) Then
                ' The new counter starts at the host table's current value, matching the ids just
                ' copied from TSF_Hote. For example, a TSF_Hote counter of 120 produces the row
                ' ('TSC_HoteSepa', 120). The value is joined straight from the DataRow as an
                ' Object, which Option Strict Off at the top of the file allows, and it goes into
                ' the SQL unquoted.
                SQL = " INSERT INTO ZZZ_ServeurId (ServeurId_Nom_Table, ServeurId_Prochain_Id) VALUES ('TSC_HoteSepa', " & rsNextId.Tables("NextId").Rows(0)("ServeurId_Prochain_Id") & ")"
                If Not BDD.ExecuteInsert(SQL, False) Then
                    System.Windows.Forms.MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            End If
        End If


        'Attribuer une RUM et mettre à jour les rib
        Dim rs As New DataSet
        ' DISTINCT removes the repeats caused by the join with TSC_HoteRib. Without it, a host
        ' with two debit-authorised RIB rows would appear twice and get two RUMs; with it, that
        ' host yields a single row. Hosts with no such row do not appear here, so this method
        ' gives them no RUM and leaves their TSC_HoteSepa row as it is.
        SQL = "  SELECT DISTINCT Hote_Id, HoteSepa_Id "
        SQL += " FROM TSC_HoteSepa "
        SQL += "   INNER JOIN TSF_Hote USING (Hote_Id) "
        SQL += "   INNER JOIN TSC_HoteRib USING (Hote_Id) "
        ' The flag is compared with True, so rows where HoteRib_AutorisePrelev is false or null
        ' are left out.
        SQL += " WHERE HoteRib_AutorisePrelev = True "
        If Not BDD.ExecuteSelect(SQL, "HotesPrelevables", rs, False) Then
            System.Windows.Forms.MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim HoteNom As String
        ' Rows are handled one at a time, and the first failure returns False. RUMs already given
        ' to earlier hosts stay in place. For these failures this method shows no message box of
        ' its own, unlike the SQL failures above.
        For Each row As DataRow In rs.Tables("HotesPrelevables").Rows
            ' HoteNom holds the generated RUM text, built from the host id rather than the SEPA
            ' id. CInt converts the database value to Integer; a value that cannot be converted,
            ' or lies outside the Integer range, raises an exception instead of producing a False
            ' result. A Nothing result from GenerateRUM ends the migration with False.
            HoteNom = Sepa.GenerateRUM(CInt(row("Hote_Id")))
            If HoteNom Is Nothing Then Return False
            ' The prefix is added after generation, so a generated "ABC" is stored as "++ABC".
            ' Every reference attributed by this migration therefore differs from the raw output
            ' of Sepa.GenerateRUM by these two leading characters.
            HoteNom = "++" + HoteNom

            ' The RUM is attached to the SEPA record through HoteSepa_Id, which equals the host id
            ' for rows created above. Now is read anew on each pass, so hosts handled in the same
            ' run can get slightly different timestamps.
            If Not Sepa.AttribuerNouvelleRUM(CInt(row("HoteSepa_Id")), HoteNom, Now) Then Return False
        Next

        ' Also returns True when no host has an authorised RIB row, because the loop then runs
        ' zero times.
        Return True

    End Function

#End Region

#End Region

#End Region


#Region "Résultats d'une requête"

#End Region

End Class
