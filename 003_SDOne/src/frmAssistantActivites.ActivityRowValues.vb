' Recomputes the derived cells of one row in the activity grid GR_3 when the user edits it. It
' fills the case label and business partner from the case code, the hourly rate from the handler,
' the travel, break and effective hours from the date and hour range, the line total, and the
' pre-tax billing amount from a linked document line. MAJTotal handles cell edits: it routes date
' and hour edits to UpdateDuration, which aligns the range, fills default times from the
' per-weekday setup in clsParamHoraires, and asks getValue for each hour category. UpdateDuration
' then calls RecalculTotal, and rate or quantity edits go straight to RecalculTotal. Times are
' HHMM integers, so 900 is 9:00.
Imports SD_One_Tools
Imports IXVINOR_SBOClass
Partial Public Class frmAssistantActivites

    ''' <summary>
    ''' Fills the case label for a grid row. Only when the row has no partner yet does it also copy
    ''' the case's partner code, name and contact, so a partner the user already chose is kept. An
    ''' empty case code leaves every cell unchanged.
    ''' </summary>
    Private Shared Sub MAJLibelleDossier(ByVal pFormUID As String, ByVal indexRow As Integer)
        ' -- dossier
        Dim GridActivite As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific
        If GridActivite.DataTable.GetValue("Dossier", indexRow) <> "" Then
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim strSQL As String
            ' Single quotes in the case code are doubled before it is spliced into the literal.
            ' The inner join to OCRD means a case whose partner code has no business partner
            ' record returns no row.
            strSQL = "SELECT T0.""U_Libelle"", T0.""U_CardCode"", T1.""CardName"", T0.""U_Contact"" FROM ""@IXVINOR_DOSSIER"" T0 " & _
                     "INNER JOIN OCRD T1 ON T0.""U_CardCode"" = T1.""CardCode"" " & _
                     "WHERE T0.""Code"" = '" & Replace(CStr(GridActivite.DataTable.GetValue("Dossier", indexRow)), "'", "''") & "'"
            oRs.DoQuery(strSQL)
            GridActivite.DataTable.SetValue("Libelle", indexRow, oRs.Fields.Item("U_Libelle").Value)
            If GridActivite.DataTable.GetValue("Partenaire", indexRow) = "" Then
                GridActivite.DataTable.SetValue("Partenaire", indexRow, oRs.Fields.Item("U_CardCode").Value)
                GridActivite.DataTable.SetValue("Nom", indexRow, oRs.Fields.Item("CardName").Value)
                GridActivite.DataTable.SetValue("Contact", indexRow, oRs.Fields.Item("U_Contact").Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the row's hourly rate from clsOHEM.GetTaux for the handler in that row; an empty
    ''' handler leaves the current rate untouched.
    ''' </summary>
    Private Shared Sub MAJTauxHoraire(ByVal pFormUID As String, ByVal indexRow As Integer)
        Dim GridActivite As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        If GridActivite.DataTable.GetValue("Traité par", indexRow) <> "" Then
            GridActivite.DataTable.SetValue("Taux horaire", indexRow, clsOHEM.GetTaux(GridActivite.DataTable.GetValue("Traité par", indexRow)))
        End If
    End Sub

    ''' <summary>
    ''' Handles a cell edit in the rate, hour-quantity, date or time columns. The new cell text is
    ''' stored in the shared ValOnLostFocus and compared with ValOnGetFocus; when they match nothing
    ''' is recomputed, so focus passing through a cell does not rewrite the row.
    ''' </summary>
    Private Shared Sub MAJTotal(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim Row As Integer = pEvent.Row()

        ValOnLostFocus = CType(CType(SBOforms.Item(pFormUID).Items.Item("GR_3").Specific, SAPbouiCOM.Grid).DataTable.GetValue(pEvent.ColUID, Row), String)
        If ValOnGetFocus = ValOnLostFocus Then
            Exit Sub
        End If

        SBOforms.Item(pFormUID).Freeze(True)

        ' Rate and hour-quantity edits only need the total, while date and time edits rebuild the
        ' three hour columns first. The flags tell UpdateDuration which end moved and whether a
        ' date (True) or a time (False) changed.
        Select Case pEvent.ColUID
            Case "Taux horaire", "Heures effectives", "Heures de déplacement", "Heures de pause"
                RecalculTotal(pFormUID, pEvent.Row)
            Case "Date de début"
                UpdateDuration(pFormUID, pEvent.Row, True, False, True)
            Case "Date de fin"
                UpdateDuration(pFormUID, pEvent.Row, False, True, True)
            Case "Heure de début"
                UpdateDuration(pFormUID, pEvent.Row, True, False, False)
            Case "Heure de fin"
                UpdateDuration(pFormUID, pEvent.Row, False, True, False)
        End Select

        SBOforms.Item(pFormUID).Freeze(False)

    End Sub
    ''' <summary>
    ''' Keeps the row's start/end range consistent after one end changes, then rewrites the travel,
    ''' break and effective hour columns and the total. Debut and fin mark the edited end. IsDate
    ''' says a date was edited, in which case the setup times of the first and last day replace the
    ''' start and end times.
    ''' </summary>
    Private Shared Sub UpdateDuration(ByVal pFormUID As String, ByVal indexRow As Integer, ByVal Debut As Boolean, ByVal fin As Boolean, ByVal IsDate As Boolean)
        Dim GridActivite As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim xDeb As Date = GridActivite.DataTable.GetValue("Date de début", indexRow)
        Dim Xfin As Date = GridActivite.DataTable.GetValue("Date de fin", indexRow)
        SBOforms.Item(pFormUID).Freeze(True)
        Dim nbPause As Double = 0
        Dim TotalHoureTravail As Double = 0
        Dim TotalHoureTraject As Double = 0
        ' On a single day, a start time later than the end time is corrected by copying the edited
        ' time onto the other end. For example, setting the end to 800 while the start is 900
        ' makes the start 800, a zero-length span. Date edits skip this step.
        If xDeb = Xfin And GridActivite.DataTable.GetValue("Heure de début", indexRow) > GridActivite.DataTable.GetValue("Heure de fin", indexRow) Then
            If Not IsDate And fin Then
                GridActivite.DataTable.SetValue("Heure de début", indexRow, GridActivite.DataTable.GetValue("Heure de fin", indexRow))
            End If

            If Not IsDate And Debut Then
                GridActivite.DataTable.SetValue("Heure de fin", indexRow, GridActivite.DataTable.GetValue("Heure de début", indexRow))
            End If
        End If

        'contrôle sur la date
        If xDeb > Xfin Then
            ' A start date after the end date pulls the other date onto the edited one. Setting
            ' fin or Debut here means that on a date edit the moved end also takes its time from
            ' the setup. For example, moving the start past the end makes both dates equal and
            ' both times that day's setup times.
            If Debut Then
                Xfin = xDeb
                fin = True
                GridActivite.DataTable.SetValue("Date de fin", indexRow, GridActivite.DataTable.GetValue("Date de début", indexRow))
            Else
                Debut = True
                xDeb = Xfin
                GridActivite.DataTable.SetValue("Date de début", indexRow, GridActivite.DataTable.GetValue("Date de fin", indexRow))
            End If
        End If
        Dim hrFin As clsParamHoraires = Nothing
        ' Each day from the start date to the end date is read from the setup. The start hour
        ' is taken from the first day's setup and the end hour from the last day's.
        While xDeb <= Xfin
            hrFin = Nothing
            Try
                hrFin = New clsParamHoraires(xDeb.DayOfWeek)
            Catch ex As Exception
                ' When the day's setup cannot be built, the fallback is an 8-hour day with 900 and
                ' 1800 as start and end times. The date still advances by one day, so the loop
                ' ends.
                TotalHoureTravail = TotalHoureTravail + 8
                nbPause += 1
                If Debut And IsDate Then
                    GridActivite.DataTable.SetValue("Heure de début", indexRow, 900)
                    Debut = False
                End If
                xDeb = xDeb.AddDays(1)
                If fin And IsDate And xDeb > Xfin Then
                    GridActivite.DataTable.SetValue("Heure de fin", indexRow, 1800)
                End If
            End Try
            ' hrFin stays Nothing after the fallback, so this branch runs only with a valid setup
            ' and each day advances the date exactly once.
            If hrFin IsNot Nothing Then
                TotalHoureTravail = TotalHoureTravail + hrFin.Effectif
                nbPause += hrFin.Pause
                TotalHoureTraject += hrFin.Trajet

                ' Debut is cleared after the first day, so only that day sets the start time. The
                ' end time is written on the pass that moves xDeb past Xfin, which is the last
                ' day.
                If Debut And IsDate Then
                    GridActivite.DataTable.SetValue("Heure de début", indexRow, hrFin.HeureDebut)
                    Debut = False
                End If

                xDeb = xDeb.AddDays(1)
                If fin And IsDate And xDeb > Xfin Then
                    GridActivite.DataTable.SetValue("Heure de fin", indexRow, hrFin.HeureFin)
                End If
            End If
        End While
        ' getValue reads the row as it stands now, after the dates and times above may have been
        ' rewritten.
        GridActivite.DataTable.SetValue("Heures de déplacement", indexRow, getValue("Trajet", GridActivite.DataTable.GetValue("Date de début", indexRow), GridActivite.DataTable.GetValue("Heure de début", indexRow), GridActivite.DataTable.GetValue("Date de fin", indexRow), GridActivite.DataTable.GetValue("Heure de fin", indexRow)))
        GridActivite.DataTable.SetValue("Heures de pause", indexRow, getValue("Pause", GridActivite.DataTable.GetValue("Date de début", indexRow), GridActivite.DataTable.GetValue("Heure de début", indexRow), GridActivite.DataTable.GetValue("Date de fin", indexRow), GridActivite.DataTable.GetValue("Heure de fin", indexRow)))
        GridActivite.DataTable.SetValue("Heures effectives", indexRow, getValue("Effectif", GridActivite.DataTable.GetValue("Date de début", indexRow), GridActivite.DataTable.GetValue("Heure de début", indexRow), GridActivite.DataTable.GetValue("Date de fin", indexRow), GridActivite.DataTable.GetValue("Heure de fin", indexRow)))
        SBOforms.Item(pFormUID).Freeze(False)
        ' RecalculTotal freezes and unfreezes the form again itself.
        RecalculTotal(pFormUID, indexRow)
    End Sub
    ''' <summary>
    ''' Returns the hours of one category ("Effectif", "Trajet" or "Pause") for a span given as
    ''' dates plus HHMM times, using each weekday's setup. Days whose setup cannot be built are
    ''' skipped and add nothing.
    ''' </summary>
    Private Shared Function getValue(ByVal type As String, ByVal StartDate As Date, ByVal hrDeb As Integer, ByVal EndDate As Date, ByVal hrFin As Integer) As Double
        Dim prmHours As clsParamHoraires
        Dim TotalHour As Double
        Dim TotalTravail As Double = 0
        Dim TotakTraject As Double = 0
        Dim TotalPause As Double = 0
        Dim xDate As Date = StartDate

        While xDate <= EndDate
            Try
                prmHours = New clsParamHoraires(xDate.DayOfWeek)

                ' A single-day span whose times differ from the setup is measured directly,
                ' decoding HHMM as hours and minutes; 900 to 1200 is 3 hours.
                If StartDate = EndDate And (prmHours.HeureDebut <> hrDeb Or prmHours.HeureFin <> hrFin) Then
                    Dim Debut As Date = xDate.AddHours(hrDeb \ 100).AddMinutes(hrDeb Mod 100)
                    Dim Fin As Date = EndDate.AddHours(hrFin \ 100).AddMinutes(hrFin Mod 100)
                    Dim duree As Double
                    duree = DateDiff(DateInterval.Minute, Debut, Fin) / 60
                    ' A span of at most half the day's effective hours counts wholly as work, with
                    ' no break or travel. With a setup of 8 effective, 1 break and 0.5 travel
                    ' hours, 3 hours gives work 3. A span of 900 to 1500 gives 6 > 4, so break 1,
                    ' travel 0.5 and work 6 - 1 - 0.5 = 4.5.
                    If duree <= prmHours.Effectif / 2 Then
                        TotalTravail = duree
                        Exit While
                    Else
                        TotalPause = TotalPause + prmHours.Pause
                        TotakTraject = TotakTraject + prmHours.Trajet
                        TotalTravail = duree - TotalPause - TotakTraject
                        Exit While
                    End If
                Else
                    ' Otherwise each day adds its full setup, and the first and last days are then
                    ' trimmed by the gap between the setup times and the entered times.
                    TotalTravail = TotalTravail + prmHours.Effectif
                    TotalPause = TotalPause + prmHours.Pause
                    TotakTraject = TotakTraject + prmHours.Trajet
                    Dim pausematin As Double = 0

                    If xDate = StartDate And prmHours.HeureDebut <> hrDeb Then
                        Dim Debut As Date = xDate.AddHours(hrDeb \ 100).AddMinutes(hrDeb Mod 100)
                        Dim DebutJournee As Date = xDate.AddHours(prmHours.HeureDebut \ 100).AddMinutes(prmHours.HeureDebut Mod 100)
                        Dim matin As Double = DateDiff(DateInterval.Minute, DebutJournee, Debut) / 60
                        ' The start gap is compared with half the running work total, which on the
                        ' first day is that day's effective hours. Cutting more than half drops
                        ' the day's break: start 1400 against a 900 setup with 8 effective hours
                        ' gives 5 > 4, so work becomes 3 and break 0. A start before the setup
                        ' time gives a negative gap and adds hours.
                        If (matin > TotalTravail / 2) Then
                            pausematin = prmHours.Pause
                        End If
                        TotalTravail = TotalTravail - DateDiff(DateInterval.Minute, DebutJournee, Debut) / 60
                    End If

                    If xDate = EndDate And prmHours.HeureFin <> hrFin Then
                        Dim Fin As Date = xDate.AddHours(hrFin \ 100).AddMinutes(hrFin Mod 100)
                        Dim finJournee As Date = xDate.AddHours(prmHours.HeureFin \ 100).AddMinutes(prmHours.HeureFin Mod 100)
                        Dim soir As Double = DateDiff(DateInterval.Minute, Fin, finJournee) / 60

                        ' On the last day the threshold uses the work total accumulated over all
                        ' days, and a break already dropped for a late start on the same day is
                        ' not dropped twice.
                        If soir > TotalTravail / 2 And pausematin = 0 Then
                            pausematin = prmHours.Pause
                        End If
                        TotalTravail = TotalTravail - DateDiff(DateInterval.Minute, Fin, finJournee) / 60
                    End If

                    ' pausematin restarts at zero each day, so at most one break per day is
                    ' removed.
                    TotalPause = TotalPause - pausematin
                End If
                xDate = xDate.AddDays(1)
            Catch ex As Exception
                ' Advancing here keeps the loop moving when the setup fails; that day adds nothing
                ' to any total.
                xDate = xDate.AddDays(1)
            End Try

        End While
        Select Case type
            Case "Effectif"
                getValue = TotalTravail
            Case "Trajet"
                getValue = TotakTraject
            Case "Pause"
                getValue = TotalPause
            Case Else
                getValue = TotalHour
        End Select

    End Function
    Private Shared Sub RecalculTotal(ByVal pFormUID As String, ByVal Row As Integer)
        SBOforms.Item(pFormUID).Freeze(True)
        Dim GridActivite As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery("SELECT * FROM ""@IXVINOR_PARAMTEMPS"" WHERE ""U_TypeDossier"" = (SELECT ""U_TypeDossier"" FROM ""@IXVINOR_DOSSIER"" WHERE ""Code"" = '" & Replace(CStr(GridActivite.DataTable.GetValue("Dossier", GridActivite.GetDataTableRowIndex(Row))), "'", "''") & "')")
        Dim NbHrDurant As Double
        If Not oRS.EoF Then
            NbHrDurant = 0
            If oRS.Fields.Item("U_Pause").Value = "Y" Then
                NbHrDurant = NbHrDurant + GridActivite.DataTable.GetValue("Heures de pause", GridActivite.GetDataTableRowIndex(Row))
            End If
            If oRS.Fields.Item("U_Effectif").Value = "Y" Then
                NbHrDurant = NbHrDurant + GridActivite.DataTable.GetValue("Heures effectives", GridActivite.GetDataTableRowIndex(Row))
            End If
            If oRS.Fields.Item("U_Trajet").Value = "Y" Then
                NbHrDurant = NbHrDurant + GridActivite.DataTable.GetValue("Heures de déplacement", GridActivite.GetDataTableRowIndex(Row))
            End If
        Else
            ' With no record for the case type, effective plus travel hours are billed and breaks
            ' are not; rate 50 with effective 6 and travel 1 gives 350.
            NbHrDurant = GridActivite.DataTable.GetValue("Heures effectives", GridActivite.GetDataTableRowIndex(Row)) + GridActivite.DataTable.GetValue("Heures de déplacement", GridActivite.GetDataTableRowIndex(Row))
        End If
        GridActivite.DataTable.SetValue("Total", GridActivite.GetDataTableRowIndex(Row), GridActivite.DataTable.GetValue("Taux horaire", GridActivite.GetDataTableRowIndex(Row)) * NbHrDurant)
        SBOforms.Item(pFormUID).Freeze(False)
    End Sub

    ''' <summary>
    ''' Copies the unit price of the linked document line into the pre-tax billing column.
    ''' </summary>
    Private Shared Sub MAJMontantFacturation(ByVal pFormUID As String, ByVal indexRow As Integer)
        Dim GridActivite As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("GR_3").Specific
        Dim oRec As SAPbobsCOM.Recordset
        Dim strSQL As String
        With GridActivite.DataTable
            oRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' {{Table}} is a placeholder filled below, forming the header table O{{Table}} and the
            ' line table {{Table}}1. DocEntry comes from SBOTools.GetObjectKeyFromStrings over the
            ' document type and linked document. Both numbers are formatted with the invariant
            ' culture so they splice in as plain integers.
            strSQL = "SELECT T1.""Price"" FROM ""O{{Table}}"" T0 INNER JOIN ""{{Table}}1"" T1 ON T0.""DocEntry"" = T1.""DocEntry"" WHERE T0.""DocEntry"" = " & Convert.ToInt32(SBOTools.GetObjectKeyFromStrings(.GetValue("Type de document", indexRow).ToString(), .GetValue("Document lié", indexRow).ToString())).ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND T1.""LineNum"" = " & Convert.ToInt32(GridActivite.DataTable.GetValue("Ligne de document", indexRow)).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' Type 17 reads ORDR/RDR1 and type 13 reads OINV/INV1. Any other type returns before
            ' the query and leaves the billing amount unchanged.
            Select Case .GetValue("Type de document", indexRow).ToString()
                Case "17"
                    strSQL = strSQL.Replace("{{Table}}", "RDR")
                Case "13"
                    strSQL = strSQL.Replace("{{Table}}", "INV")
                Case Else
                    Exit Sub
            End Select
            oRec.DoQuery(strSQL)
            .SetValue("Facturation HT", indexRow, oRec.Fields.Item("Price").Value)
        End With
    End Sub

    ''' <summary>
    ''' Applies a business partner choose-from-list result to the event row. The three partner cells
    ''' are cleared first, so a selection that returns nothing leaves them empty; any exception is
    ''' swallowed.
    ''' </summary>
    Private Shared Sub ChooseFromListPartenaire(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim dtIni As Date = Now
        Try
            Dim GridActivite As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("GR_3").Specific

            GridActivite.DataTable.SetValue("Partenaire", pEvent.Row(), "")
            GridActivite.DataTable.SetValue("Nom", pEvent.Row(), "")
            GridActivite.DataTable.SetValue("Contact", pEvent.Row(), "")

            If Not pEvent Is Nothing AndAlso CObj(pEvent).SelectedObjects IsNot Nothing Then
                For i As Integer = 0 To CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.Rows.Count - 1
                    ' Each pass reads row 0 of the selection, so the cells end up holding the
                    ' first selected partner's code, name and contact person.
                    GridActivite.DataTable.SetValue("Partenaire", pEvent.Row(), CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CardCode", 0))
                    GridActivite.DataTable.SetValue("Nom", pEvent.Row(), CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CardName", 0))
                    GridActivite.DataTable.SetValue("Contact", pEvent.Row(), CType(pEvent, SAPbouiCOM.ChooseFromListEvent).SelectedObjects.GetValue("CntctPrsn", 0))
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
