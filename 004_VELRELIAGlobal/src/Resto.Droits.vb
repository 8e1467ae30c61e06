' Decides whether a guest may pass a restaurant terminal for a given day, application and meal
' usage. It returns three flags by reference: meal planned, terminal allowed and within the time
' slot. It first loads that week's rights grids assigned directly to the guest, and only if none
' exist falls back to the grids attached to the guest's regime. Each grid row that accepts the
' terminal is checked against the day's column. Each flag left False adds a red line to Rapport.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports System.Resources
Imports VELRELIA


Partial Public Class Resto

#Region "Gestion des Droits"
    Public Shared Sub SetDroitsPassage(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer, ByVal _NumSemaine As Integer, ByRef IsRepasPrevu As Boolean, ByRef IsBorneAutorisee As Boolean, ByRef IsInPlageHoraire As Boolean)

        Dim IsValide As Boolean
        Dim dtStart As Date

        Dim ds As DataSet
        Dim sQuery As String
        ds = New DataSet

        ' All three ByRef flags are reset here, so whatever the caller passes in is ignored.
        IsRepasPrevu = False
        IsBorneAutorisee = False
        IsInPlageHoraire = False

        ' A week of -1 means the configured current week: passing -1 queries with
        ' ConfigGeneral.Config_Semaine_Actuel instead.
        If _NumSemaine = -1 Then
            _NumSemaine = ConfigGeneral.Config_Semaine_Actuel
        End If
        sQuery = "SELECT TSF_DroitRestoGrille.*, TSF_DroitResto.DroitResto_Borne "
        sQuery = sQuery & " FROM TSF_HoteDroitResto "
        sQuery = sQuery & vbTab & "INNER JOIN TSF_DroitResto ON TSF_HoteDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
        sQuery = sQuery & vbTab & "INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
        sQuery = sQuery & " WHERE TSF_DroitResto.DroitResto_En_Service "
        sQuery = sQuery & vbTab & "AND TSF_HoteDroitResto.Hote_Id = " & _Hote_Id
        sQuery = sQuery & vbTab & "AND TSF_DroitResto.Appli_Id = " & _Appli_Id
        sQuery = sQuery & vbTab & "AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage
        sQuery = sQuery & vbTab & "AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & _NumSemaine

        ' On a query error the message is shown and the method returns with all flags False and no
        ' Rapport lines added.
        If Not BDD.ExecuteSelect(sQuery, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Only when the guest has no direct rights for this week, application and usage are the
        ' rights inherited through the guest's regime used; direct rights, when present, fully
        ' replace them.
        If ds.Tables(0).Rows.Count = 0 Then
            ds = New DataSet
            sQuery = "SELECT TSF_DroitRestoGrille.*, TSF_DroitResto.DroitResto_Borne  "
            sQuery = sQuery & " FROM TSF_Hote "
            sQuery = sQuery & vbTab & "INNER JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id "
            sQuery = sQuery & vbTab & "INNER JOIN TSF_RegimeDroitResto ON TSF_Regime.Regime_Id = TSF_RegimeDroitResto.Regime_Id "
            sQuery = sQuery & vbTab & "INNER JOIN TSF_DroitResto ON TSF_RegimeDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
            sQuery = sQuery & vbTab & "INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
            sQuery = sQuery & " WHERE TSF_DroitResto.DroitResto_En_Service "
            sQuery = sQuery & vbTab & "AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
            sQuery = sQuery & vbTab & "AND TSF_DroitResto.Appli_Id = " & _Appli_Id & " "
            sQuery = sQuery & vbTab & "AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
            sQuery = sQuery & vbTab & "AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & _NumSemaine & " "

            If Not BDD.ExecuteSelect(sQuery, "Liste", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If

        If ds.Tables(0).Rows.Count > 0 Then

            For Each dr As DataRow In ds.Tables(0).Rows

                ' A row applies when IsBitTrue accepts _NumBorne against its DroitResto_Borne
                ' value, or when that value is 0, which admits any terminal. Rows failing this
                ' test set no flag at all.
                If Conversion.Convert.IsBitTrue(dr("DroitResto_Borne"), _NumBorne) Or dr("DroitResto_Borne") = 0 Then
                    Dim sValue As String = ""
                    Select Case _Jour.DayOfWeek
                        Case DayOfWeek.Monday
                            sValue = dr("DroitRestoGrille_Lun")
                        Case DayOfWeek.Tuesday
                            sValue = dr("DroitRestoGrille_Mar")
                        Case DayOfWeek.Wednesday
                            sValue = dr("DroitRestoGrille_Mer")
                        Case DayOfWeek.Thursday
                            sValue = dr("DroitRestoGrille_Jeu")
                        Case DayOfWeek.Friday
                            sValue = dr("DroitRestoGrille_Ven")
                        Case DayOfWeek.Saturday
                            sValue = dr("DroitRestoGrille_Sam")
                        Case DayOfWeek.Sunday
                            sValue = dr("DroitRestoGrille_Dim")
                    End Select
                    ' A "1" anywhere in the day's string marks the meal as planned, e.g. "0010"
                    ' counts. Once True it is never reset by later rows.
                    If Not IsRepasPrevu Then
                        IsRepasPrevu = sValue.IndexOf("1") > -1
                    End If
                    ' Becomes True as soon as any row passes the terminal test, even if that row
                    ' plans no meal.
                    IsBorneAutorisee = True

                    Select Case _Appli_Id
                        Case Appli.Self
                            Select Case _Usage
                                Case Usage.Petit_Dejeuner
                                    dtStart = Constantes.PDJ_DEBUT
                                Case Usage.Collation
                                    dtStart = Constantes.COLL_DEBUT
                                Case Usage.Dejeuner
                                    dtStart = Constantes.DEJ_DEBUT
                                Case Usage.Gouter
                                    dtStart = Constantes.GOUT_DEBUT
                                Case Usage.Diner
                                    dtStart = Constantes.DIN_DEBUT
                            End Select
                            ' For the self service, the day string goes to IsBitTrue with a
                            ' position that GetNumMinute derives from _Jour, 5 and the usage's
                            ' start time. dtStart is declared outside the loop, so a usage not
                            ' listed reuses the previous row's value or the default Date.
                            IsValide = Conversion.Convert.IsBitTrue(sValue, DateHeure.DateHeure.GetNumMinute(_Jour, 5, dtStart))
                        Case Appli.Cafeteria
                            ' For the cafeteria only the first character counts: "1000" is valid,
                            ' "0100" is not.
                            IsValide = sValue.StartsWith("1")
                    End Select

                    ' IsValide is method-scoped as well, so for an application other than Self or
                    ' Cafeteria it carries over from an earlier row, or stays False if there is
                    ' none.
                    If Not IsInPlageHoraire Then
                        IsInPlageHoraire = IsValide
                    End If

                    'Sortie si necessaire
                    If IsInPlageHoraire Then
                        ' The scan stops only once one row gives a planned meal and one gives a
                        ' valid slot; otherwise every remaining row is still checked.
                        If IsRepasPrevu Then
                            If IsInPlageHoraire Then
                                Exit For
                            End If
                        End If
                    End If

                End If

            Next

        End If

        ' Each failed check adds its own red message, so a guest failing all three gets three
        ' report lines.
        If Not IsRepasPrevu Then
            Rapport.Add(rmAnomalie.GetString(6), Drawing.Color.Red)
        End If

        If Not IsBorneAutorisee Then
            Rapport.Add(rmAnomalie.GetString(7), Drawing.Color.Red)
        End If

        If Not IsInPlageHoraire Then
            Rapport.Add(rmAnomalie.GetString(8), Drawing.Color.Red)
        End If
    End Sub

#End Region
End Class
