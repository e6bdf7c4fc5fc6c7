' Code-behind for a WPF invoice list. The constructor builds a RechnungsListViewModel from the
' data source and plugin manager, makes it the DataContext and applies the user's saved column
' layout. Double-clicking a data cell runs the view model's BearbeitenCommand. Other handlers
' acknowledge or un-acknowledge selected invoices, set the Report flag on rows, save the column
' layout and record the sort column in the session. cmdRechnungDruken opens a report window for
' the chosen invoice and subscribes UpdateReportDataset, which rebuilds the report's data tables
' with computed meter, cost and summary rows before the report renders.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports ISH
Imports ISH.XMLStructure
Imports System.Data.SqlClient
Imports TORTERIO.Wpf.Controls
Imports TORTERIO.Secure.Interface
Imports ISH.PlugInLib
Imports ISH.BLL
Imports ISH.BLL.LROOE
Imports System.Data.Common


Public Class RechnungList

	''' <summary>
	''' Data source for every query and update in this class; it is also handed to the view model
	''' and the report helpers.
	''' </summary>
	Private m_ds As ISHDataSource
	''' <summary>
	''' Only given to the view model; the report path and the current user are read through
	''' PlugInManager's shared members instead.
	''' </summary>
	Private m_PluginManager As ISH.PlugInLib.PlugInManager
	''' <summary>
	''' Each list view has its own view model.
	''' </summary>
	Public m_viewModel As RechnungsListViewModel
	''' <summary>
	''' Angabe der verschiedenen Bearbeitungszustände für eine Rechnung
	''' </summary>
	''' <remarks></remarks>
	Public Enum ModeEnumRechnung
		Neu = 1				' Rechnung wird angelegt 
		Bearbeiten = 2		' Rechnung besteht schon 
	End Enum
	Public Shared pSortierungRechnung As String = ""
	Public Shared pSortierungDirRechnung As System.ComponentModel.ListSortDirection
	''' <summary>
	''' InitializeComponent must run first because LoadAnsicht reads the grid the XAML creates. The
	''' view model is built before it becomes the DataContext, so bindings resolve against a ready
	''' instance.
	''' </summary>
	Sub New(ds As ISHDataSource, pluginmanager As PlugInManager)
		InitializeComponent()
		m_ds = ds
		m_PluginManager = pluginmanager
		m_viewModel = New RechnungsListViewModel(m_ds, m_PluginManager)
		Me.DataContext = m_viewModel
		' The saved layout is looked up by PlugInManager.Instance's current user, so that shared
		' instance must be set up before this control is constructed.
		LoadAnsicht(Me.dgRechnungsliste)
	End Sub


	Private Sub RechnungList_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

	End Sub

	Private Sub dgRechnungsliste_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles dgRechnungsliste.MouseDoubleClick
		' Skip if it wasn't the left button
		If Not e.ChangedButton = MouseButton.Left Then
			Return
		End If

		' Skip if not on a DataGridCell or column header
		Dim cellOrColumnHeader As DependencyObject = CType(e.OriginalSource, DependencyObject)
		' Walks up the visual tree from the clicked element until it reaches a cell, a column
		' header or the root, where GetParent returns Nothing.
		While cellOrColumnHeader IsNot Nothing AndAlso Not(TypeOf cellOrColumnHeader Is DataGridCell OrElse TypeOf cellOrColumnHeader Is DataGridColumnHeader)
			cellOrColumnHeader = VisualTreeHelper.GetParent(cellOrColumnHeader)
		End While

		If cellOrColumnHeader Is Nothing Then
			Return
		End If

		' Header double-clicks are found by the walk but ignored, so only data cells start
		' editing. The command gets the grid's SelectedItem, not the clicked cell's row.
		If TypeOf cellOrColumnHeader Is DataGridCell Then
			'Beim Doppelklicken in eine Zelle sollen die Positionen bearbeitet werden
			If CType(Me.DataContext, RechnungsListViewModel).BearbeitenCommand.CanExecute(dgRechnungsliste.SelectedItem) Then
				CType(Me.DataContext, RechnungsListViewModel).BearbeitenCommand.Execute(dgRechnungsliste.SelectedItem)
			End If

		End If
	End Sub
	''' <summary>
	''' Passes the view model's report ID string to the Excel report; failures are only logged, not
	''' shown.
	''' </summary>
	Private Sub MenuItemPrint()
		Try
			Dim ret As String = GetReportIds()
			ReportAusgaben.ExcelReportRechnung(m_ds, ret, True, "", "", "")
		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler beim Report", ex)
		End Try
	End Sub
	Private Sub MenuItemQuittieren()
		Dim ids As String = ""

		Try
			' On No nothing is changed and the list is not reloaded.
			If MsgBox("Wollen Sie die Rechnung(en) quittieren?", MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "Rechnungsverwaltung") = vbYes Then
				' Only rows not yet acknowledged are collected as a list like 12,15. If none
				' qualifies, an empty string is still passed on.
				For Each rv As DataRowView In dgRechnungsliste.SelectedItems
					If IsDBNull(rv("IsQuittiert")) Then
						ids &= rv("AutoID") & ","
					End If
				Next
				' Drops the trailing separator, so "12,15," becomes "12,15".
				ids = ids.TrimEnd(","c)
				' The value 1 marks the collected invoices as acknowledged. The grid rows are not
				' edited locally, so the reload that follows is what shows the new state.
				DBLayer.SetISQuittiert(m_ds, ids, 1)
				m_viewModel.LoadFilteredList()
			End If
		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler beim Quittieren", ex)
		End Try

	End Sub
	''' <summary>
	''' Mirror of MenuItemQuittieren: it collects only acknowledged rows and clears their flag.
	''' </summary>
	Private Sub MenuItemQuittierenAufheben()
		Dim ids As String = ""
		Try
			If MsgBox("Wollen Sie die Quittierung aufheben?", MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "Rechnungsverwaltung") = vbYes Then
				For Each rv As DataRowView In dgRechnungsliste.SelectedItems
					' Only rows whose flag is true are collected. Nothing is passed in place of 1,
					' which sets the flag to NULL.
					If Not IsDBNull(rv("IsQuittiert")) AndAlso CBool(rv("IsQuittiert")) Then
						ids &= rv("AutoID") & ","
					End If
				Next
				ids = ids.TrimEnd(","c)
				DBLayer.SetISQuittiert(m_ds, ids, Nothing)
				' Reload so the grid reflects the cleared flags.
				m_viewModel.LoadFilteredList()
			End If
		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler beim Quittieren", ex)
		End Try
	End Sub
	''' <summary>
	''' Returns an empty string when there is no view model, which cmdRechnungDruken treats as
	''' nothing selected.
	''' </summary>
	Public Function GetReportIds() As String
		If m_viewModel IsNot Nothing Then
			Return m_viewModel.GetReportIds()
		Else
			Return ""
		End If
	End Function
	Private Sub cmdRechnungDruken()
		Try
			Dim ret As String = GetReportIds
			' An empty ID string stops here with a message, before any query runs.
			If ret = String.Empty Then
				MsgBox("Es wurde kein Bericht ausgewählt" &
				   vbCrLf & "bzw. die Zeile nicht gewechselt", vbInformation)
				Exit Sub
			End If
			Dim Jahr As String = ""
			Dim SQLStringJahr As String = "select VorbuchNrJahr,rechnungstyp from T_RV_RECHNUNGEN where AutoID = @AutoID"
			' The ID string is bound as the AutoID parameter. If no invoice row matches, the empty
			' Else branch runs and no report opens.
			Dim dt_Jahr As DataTable = m_ds.RunQuery(SQLStringJahr, New DbParameter() {m_ds.GetNewParameter("AutoID", ret)})
			Dim Report As FReports
			If dt_Jahr.Rows.Count > 0 Then
				Jahr = dt_Jahr.Rows(0)("VorbuchNrJahr")
				Dim aModulFilter() As String = {"000000-000-000"}
				Dim rpath As String = PlugInManager.ReportsPath
				Report = New FReports(rpath, "RVDirekt", aModulFilter, m_ds.Connection, "", "TORTERIO", ReportWindowStyle.Window, EnumReportAusgabe.Bildschirm)
				Report.Filter = FReports.FilterScope.Rechnung
				Report.SQLParameters.Add("@Jahr", Jahr)
				' Both bounds are the invoice's VorbuchNrJahr text with fixed suffixes, so the
				' date range always follows that year.
				Report.SQLParameters.Add("@Beginn", Jahr & "0101000000")
				Report.SQLParameters.Add("@Ende", Jahr & "1231000000")
				Report.SQLParameters.Add("@RechnungsID", ret)

				' Type 3 picks VELDATEC_HK and type 2 picks VELDATEC_BK, the same names
				' UpdateReportDataset checks. Any other type leaves FReports' own selection.
				If dt_Jahr.Rows(0)("rechnungstyp") = "3" Then
					Report.SelectedReport = "VELDATEC_HK"
				ElseIf dt_Jahr.Rows(0)("rechnungstyp") = "2" Then
					Report.SelectedReport = "VELDATEC_BK"
				End If

				' Locks the report choice so the user cannot switch away from the report picked
				' above.
				Report.SelectReportEnabled = False
				' The handler is attached before RunReport, so data set requests raised during the
				' run reach UpdateReportDataset.
				AddHandler Report.UpdateReportDataSetEvent, AddressOf UpdateReportDataset
				Report.Show()
				Report.RunReport()
			Else

			End If


		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler beim Report", ex)
		End Try
	End Sub
	Private Sub MenuItemAlle(sender As Object, e As RoutedEventArgs)
		Try
			ZeilenMarkieren(1)
		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler bei Alle auswählen", ex)
		End Try
	End Sub
	Private Sub MenuItemKeine(sender As Object, e As RoutedEventArgs)
		Try
			ZeilenMarkieren(0)
		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler bei Keine auswählen", ex)
		End Try
	End Sub
	''' <summary>
	''' 1 sets Report to True on every row of the view model's list, 0 sets it to False, and 2 or
	''' any other value changes nothing.
	''' </summary>
	Private Sub ZeilenMarkieren(Selected As Integer)
		For Each rv As DataRowView In m_viewModel.Rechnungsliste

			If Selected = 0 Then
				rv("Report") = False
			ElseIf Selected = 1 Then
				rv("Report") = True
			ElseIf Selected = 2 Then
			End If

		Next
	End Sub
	''' <summary>
	''' Called by the report for each data set. Only VELDATEC_BK/RV_Zuw and VELDATEC_HK/HK get a
	''' rebuilt copy in e.UpdatedData; the original e.Data is never modified.
	''' </summary>
	Private Sub UpdateReportDataset(sender As Object, e As ISH.BLL.LROOE.UpdateReportDataSetEventArgs)
		Try
			If e.ReportName = "VELDATEC_BK" Then
				If e.DataSetName = "RV_Zuw" Then
					Dim PreisanteilGes As Double = 0
					Dim ZusatzKosten As Double = 0
					Dim KostenZusatz As Double = 0
					Dim SummeBetriebskosten As Double = 0
					Dim SummeVorauszahlung As Double = 0
					Dim Ergebnis As Double = 0
					Dim Geskosten As Double = 0
					Dim ZusatzKostenBezeichnung As String = ""
					Dim KostenanteilBezeichnung As String = ""
					Dim KostenProzent As String = ""

					e.UpdatedData = e.Data.Copy
					' GesKosten is dropped and re-added as Double so it can hold computed values.
					' Its old contents are lost, and every row starts with DBNull.
					e.UpdatedData.Columns.Remove("GesKosten")
					e.UpdatedData.Columns.Add("GesKosten", GetType(Double))


					' First pass sorts rows by Unterscheidung, case-insensitively. Vertrag rows
					' set the percentage, and Grunddaten rows split into Kostenzusatz (160),
					' Vorauszahlung (1) and ordinary cost rows. Flaechen rows are ignored.
					For Each rw As DataRow In e.UpdatedData.Rows
						If rw("Unterscheidung").ToString.ToLower = "vertrag" Then
							' Each vertrag row overwrites the percentage, so the last one read
							' wins.
							ZusatzKosten = rw("prozent")
						ElseIf rw("unterscheidung").ToString.ToLower = "grunddaten" Then
							If Not IsDBNull(rw("satzartid")) Then
								If rw("satzartID") = 160 Then   'Kostenzusatz
									KostenZusatz += rw("bruttobetrag")
									Dim SqlZusatzKostenbezeichnung As String = ""
									SqlZusatzKostenbezeichnung &= "select DISPLAY_NAME from T_MIET_ZUWEISUNGEN Mzuw" & vbNewLine
									SqlZusatzKostenbezeichnung &= "left join T_FM_LOOKUP look on look.ID = Mzuw.Ref_ID" & vbNewLine
									SqlZusatzKostenbezeichnung &= " where Areal_ID = @ArealId and Mzuw.Unterscheidung = 4" & vbNewLine
									' Keeps only entries valid across the row's billing year: they
									' start by January 1 or within that year, or have no start,
									' and they end by December 31 or later, or have no end.
									SqlZusatzKostenbezeichnung &= "and  (gueltigVon <= DATEFROMPARTS(@Jahr, 1, 1) or gueltigVon is null  or year(gueltigvon) = @Jahr) and (GueltigBis >= DATEFROMPARTS(@Jahr, 12, 31) or GueltigBis is null)" & vbNewLine
									Dim dtZusatzKostenbezeichnung As DataTable = m_ds.RunQuery(SqlZusatzKostenbezeichnung, New DbParameter() {m_ds.GetNewParameter("ArealId", rw("areal_id")), m_ds.GetNewParameter("Jahr", rw("abrechnungsjahr"))})
									For Each rwzus As DataRow In dtZusatzKostenbezeichnung.Rows
										' Each name ends in ";" and is appended once, even when
										' several Kostenzusatz rows find it.
										If Not (";" & ZusatzKostenBezeichnung).Contains(";" & rwzus("Display_name").ToString & ";") Then
											ZusatzKostenBezeichnung &= rwzus("Display_name").ToString & ";"
										End If
									Next
								ElseIf rw("satzartid") = 1 Then
									SummeVorauszahlung += rw("Bruttobetrag")
								Else
									' Ordinary cost rows add bruttobetrag to the price share, but
									' Geskosten prefers tateingabewert. For example, bruttobetrag
									' 100 with tateingabewert 120 adds 100 to PreisanteilGes and
									' 120 to Geskosten.
									PreisanteilGes += rw("bruttobetrag")
									If IsDBNull(rw("tateingabewert")) Then
										Geskosten += rw("bruttobetrag")
									Else
										Geskosten += rw("tateingabewert")
									End If
								End If
							Else
								' A Grunddaten row without satzartid supplies the percentage only
								' if none is set yet; a later vertrag row still overwrites it.
								If ZusatzKosten = 0 And Not IsDBNull(rw("prozent")) Then
									ZusatzKosten = rw("prozent")
								End If
							End If
						ElseIf rw("unterscheidung").ToString.ToLower = "flaechen" Then
						End If
					Next
					' This second pass needs the percentage from the first pass to be final.
					' Example: bruttobetrag 250 with prozent 25 gives geskosten 1000. Without a
					' percentage geskosten stays empty.
					For Each rw As DataRow In e.UpdatedData.Rows
						If rw("unterscheidung").ToString.ToLower = "grunddaten" AndAlso ZusatzKosten <> 0 Then
							rw("geskosten") = (rw("bruttobetrag") * 100) / ZusatzKosten
						End If
					Next
					' FormatNumber rounds to two places and the string is converted back to
					' Double. For example, 10.004 plus 3.34 gives 13.344, stored as 13.34;
					' Ergebnis then adds SummeVorauszahlung and rounds again.
					SummeBetriebskosten = FormatNumber(PreisanteilGes + KostenZusatz, 2)
					Ergebnis = FormatNumber(SummeBetriebskosten + SummeVorauszahlung, 2)

					' One summary row named Berechnung carries all totals; it is created here and
					' added only after the loops below.
					Dim rwBerechnung As DataRow = e.UpdatedData.NewRow
					rwBerechnung("Unterscheidung") = "Berechnung"

					rwBerechnung("GesKosten") = FormatNumber(Geskosten, 2)
					rwBerechnung("Preisanteil") = FormatNumber(PreisanteilGes, 2)
					rwBerechnung("SummeBK") = FormatNumber(SummeBetriebskosten, 2)
					rwBerechnung("VorausBK") = FormatNumber(SummeVorauszahlung, 2)
					rwBerechnung("Ergebnis") = FormatNumber(Ergebnis, 2)
					rwBerechnung("KostenZusatz") = FormatNumber(KostenZusatz, 2)
					rwBerechnung("KostenZusatzBezeichnung") = ZusatzKostenBezeichnung
					rwBerechnung("prozent") = ZusatzKosten
					' Each row with a non-empty RechnungsNr and a nonzero Areal_ID runs the
					' lookup, and each result overwrites Wirtschaftskoerper, so the last
					' qualifying row decides. Only the first result row is read.
					For Each rw As DataRow In e.UpdatedData.Rows
						If Not IsDBNull(rw("RechnungsNr")) AndAlso Not IsDBNull(rw("Areal_id")) AndAlso Not rw("areal_id") = 0 AndAlso Not rw("RechnungsNr") = String.Empty Then
							Dim SQLStringWK As String = "select persext.Rohrpost,perstyp.Bezeichnung as TypName from T_MIET_RECHNUNG_ZUW zuw
													left join T_MIET_MIETER miet on zuw.Mieter_ID = miet.MIETER_ID
													left join T_FMS_PERSON_EXTENDED persext on persext.PNR in (select * from dbo.spSplitString(miet.pnr,';'))
													left join T_FMS_PERSON pers on pers.PNR = persext.PNR
													left join T_FMS_PERSON_TYP perstyp on perstyp.ID = pers.PersType
													where RechnungsNr = @Rechnungsnr and Areal_ID = @ArealId"
							Dim paramlist As New List(Of DbParameter)
							paramlist.Add(m_ds.GetNewParameter("Rechnungsnr", rw("RechnungsNr")))
							paramlist.Add(m_ds.GetNewParameter("ArealId", rw("Areal_Id")))
							Dim wk As DataTable = m_ds.RunQuery(SQLStringWK, paramlist.ToArray)

							If wk.Rows.Count > 0 Then
								' Set to "True" when Rohrpost is BGA or the person type is
								' Dienstwohnung Privat, otherwise to an empty string. If the
								' lookup returns no rows, the field stays unset.
								rwBerechnung("Wirtschaftskoerper") = If((Not IsDBNull(wk.Rows(0)("Rohrpost")) AndAlso wk.Rows(0)("Rohrpost") = "BGA") OrElse (Not IsDBNull(wk.Rows(0)("TypName")) AndAlso wk.Rows(0)("TypName") = "Dienstwohnung Privat"), "True", "")
							End If
						End If
					Next

					' Added after the loops, because adding inside a For Each over Rows would
					' change the collection being enumerated.
					e.UpdatedData.Rows.Add(rwBerechnung)
				End If
				' Marks all rows, including the summary row, as unchanged before the report reads
				' the table.
				e.UpdatedData.AcceptChanges
			ElseIf  e.ReportName = "VELDATEC_HK" Then
				If e.DataSetName = "HK" Then
					e.UpdatedData = e.Data.Copy
					Dim kostenanteil As Double = 0
					Dim leistungsAnteil As Double = 0
					Dim GrundkostenBasis As Double = 0
					Dim Betriebskosten As Double = 0
					Dim Prozent As Double = 1
					Dim FlaeschenBasis As Double = 0

					' First pass: satzartid 2 sets GrundkostenBasis, with the last such row
					' winning, and 100 is skipped. Heizkosten rows set the area basis as of
					' January 1 of their billing year and override the default Prozent of 1.
					For Each rw As DataRow In e.UpdatedData.Rows
						If IsDBNull(rw("satzartid")) Then
							Betriebskosten = rw("bruttobetrag")
						Else
							If rw("satzartid").ToString = 2 Then
								GrundkostenBasis = rw("bruttobetrag")
							Else
								If rw("satzartid").ToString = 100 Then 'Prozentualer abschlag
								Else
									Betriebskosten = rw("bruttobetrag")
								End If

							End If

						End If
						If rw("rechnungstyp").ToString.ToLower = "heizkosten" Then

							Dim Period As Date = New Date(rw("abrechnungsjahr"), 1, 1)
							FlaeschenBasis = FMEnergiemanagement.GetBezugsgroesseByAutoid(m_ds, 1, rw("bezugsgroessenID"), Period)

							If Not IsDBNull(rw("prozent")) Then
								Prozent = rw("prozent")
							End If
						End If
					Next
					kostenanteil = 0
					leistungsAnteil = 0
					Dim listDataRows As New List(Of DataRow)
					Dim GesSummetest As Double = 0
					Dim ZaehlerEinheit As String = ""
					Dim mieter_Out As Boolean = False
					' Second pass: each Heizkosten row with a meter adds a Berechnung marker row,
					' one Zaehler row per reading and price rows, all collected in listDataRows.
					For Each rw As DataRow In e.UpdatedData.Rows
						If rw("rechnungstyp").ToString.ToLower = "heizkosten" Then
							If Not IsDBNull(rw("zaehlerid")) Then
								' dt0 holds the reading end times of this meter in the billing
								' year with vmenge 1.
								Dim SqlString As String = "select  VDet.ZEIT_bis from 	  T_EM_VERBRAUCH_DETAIL VDet" & vbNewLine
								SqlString &= "left join T_EM_VERBRAUCH Ver On VDet.VB_ID = Ver.VB_ID" & vbNewLine
								SqlString = SqlString & "where vdet.ZAEHLER_ID =@ZaehlerId" & vbNewLine
								SqlString = SqlString & "And Ver.JAHR =@Jahr and vmenge=1" & vbNewLine
								Dim dt0 As DataTable = m_ds.RunQuery(SqlString, New DbParameter() {m_ds.GetNewParameter("ZaehlerId", rw("zaehlerid")), m_ds.GetNewParameter("Jahr", rw("abrechnungsjahr"))})

								Dim wherebis As String = ""
								Dim wherebisWert As String = ""
								' More than one such reading triggers the tenant check. If the
								' tenant's date_to matches a reading end, readings are limited to
								' that end. Otherwise the last mismatch limits them by start time
								' equal to date_from.
								If dt0.Rows.Count > 1 Then
									Dim sqlmieteranteil As String = "select * from T_MIET_MIETER_ZUW where areal_id=@ArealId and mieter_id=@MieterId"
									Dim dt_mieteranteil As DataTable = m_ds.RunQuery(sqlmieteranteil, New DbParameter() {m_ds.GetNewParameter("ArealId", rw("areal_id")), m_ds.GetNewParameter("MieterId", rw("mieter_id"))})
									If dt_mieteranteil.Rows.Count > 0 Then
										For Each dr As DataRow In dt0.Rows
											' Appends "00" to the stored reading time before
											' comparing it with date_to, the same way the queries
											' append '00' to zeit_bis and zeit_von.
											If dt_mieteranteil.Rows(0)("date_to") = dr("zeit_bis") + "00" Then
												wherebis = "and vdet.zeit_bis + '00'=@MieterDatum" & vbNewLine
												wherebisWert = dt_mieteranteil.Rows(0)("date_to").ToString
												Exit For
											Else
												wherebis = "and vdet.zeit_von + '00'=@MieterDatum" & vbNewLine
												wherebisWert = dt_mieteranteil.Rows(0)("date_from").ToString
											End If
										Next
									End If
								End If
								Dim SQLzaehler As String = ""
								SQLzaehler &= "select " & vbNewLine
								SQLzaehler &= "artikel.artikel_id,artikel.MENGENEINHEIT,VDet.MENGE_A,VDet.MENGE_E,VDet.PREIS,VDet.MENGE,VDet.ZEIT_VON,VDet.ZEIT_BIs,artikel.name as artikelname" & vbNewLine
								SQLzaehler &= ",dbo.FromX14Date(VDet.ZEIT_VON + '00') as ZeitVon,dbo.FromX14Date(VDet.ZEIT_Bis + '00') as ZeitBis,vmenge,preis_a,ver.anmerkung,Vdet.MEFAKTOR" & vbNewLine
								SQLzaehler &= "from T_EM_VERBRAUCH_DETAIL VDet" & vbNewLine
								SQLzaehler &= "left join T_EM_VERBRAUCH Ver on VDet.VB_ID = Ver.VB_ID" & vbNewLine
								SQLzaehler &= "left join T_EM_ARTIKEL artikel on artikel.ARTIKEL_ID = VDet.ARTIKEL_ID" & vbNewLine
								SQLzaehler &= "where vdet.ZAEHLER_ID in (@ZaehlerId)" & vbNewLine
								SQLzaehler &= "and Ver.JAHR =@Jahr" & vbNewLine
								Dim zaehlerParameter As New List(Of DbParameter)
								zaehlerParameter.Add(m_ds.GetNewParameter("ZaehlerId", rw("zaehlerid")))
								zaehlerParameter.Add(m_ds.GetNewParameter("Jahr", rw("abrechnungsjahr")))
								' The MieterDatum parameter is added only together with its
								' clause, so the query and its parameters stay in step.
								If wherebis <> String.Empty Then
									SQLzaehler &= wherebis
									zaehlerParameter.Add(m_ds.GetNewParameter("MieterDatum", wherebisWert))
								End If

								Dim dt As DataTable = m_ds.RunQuery(SQLzaehler, zaehlerParameter.ToArray)

								Dim rwBerechnung As DataRow = e.UpdatedData.NewRow
								rwBerechnung("Unterscheidung") = "Berechnung"
								listDataRows.Add(rwBerechnung)
								For Each rw0 As DataRow In dt.Rows
									Dim rwZaehlerAvon As DataRow = e.UpdatedData.NewRow
									' Any reading that starts after the tenant's move-out date
									' sets mieter_Out for the whole data set.
									If rw0("zeitvon") > ISH.BLL.FMCommon.FromX14Date(rw("mieterto")) Then
										mieter_Out = True
									End If
									rwZaehlerAvon("Unterscheidung") = "Zaehler"
									rwZaehlerAvon("Zeitvon") = rw0("Zeitvon")
									rwZaehlerAvon("Zeitbis") = rw0("zeitbis")
									rwZaehlerAvon("MengeA") = rw0("Menge_a")
									rwZaehlerAvon("MengeE") = rw0("Menge_e")
									' Consumption is end reading minus start reading. For example,
									' 1250.5 - 1000 shows as 250.500.
									Dim GesSumme As Double = rw0("Menge_e") - rw0("Menge_A")
									rwZaehlerAvon("Menge") = FormatNumber(GesSumme, 3)
									rwZaehlerAvon("Mengeneinheit") = rw0("Mengeneinheit")
									rwZaehlerAvon("Artikelname") = rw0("Artikelname")
									rwZaehlerAvon("Artikel_id") = rw0("Artikel_id")
									rwZaehlerAvon("vmenge") = rw0("vmenge")
									listDataRows.Add(rwZaehlerAvon)
									' Only vmenge 1 readings feed the Summe total, and the unit
									' comes from the last of them.
									If rw0("Vmenge") = 1 Then
										GesSummetest = GesSummetest + (rw0("Menge_e") - rw0("Menge_A"))
										ZaehlerEinheit = rw0("Mengeneinheit")
									End If
									If rw0("artikel_id") = 14 Then 'Grundleistung
									End If
									' Priced readings in kWh or MWh add menge * preis / 100 *
									' Prozent, rounded per reading; for example, 250 * 12 / 100 *
									' 1 adds 30.00. Other units add menge * preis * MEFAKTOR
									' unrounded; for example, 2 * 50 * 1.5 adds 150.
									If rw0("preis") > 0 Then

										If rw0("mengeneinheit").ToString.ToLower = "mwh" OrElse rw0("mengeneinheit").ToString.ToLower = "kwh" Then
											Dim rwArbeitspreis As DataRow = e.UpdatedData.NewRow
											rwArbeitspreis("Unterscheidung") = "Arbeitspreis"
											rwArbeitspreis("menge") = rw0("preis")
											rwArbeitspreis("anmerkung") = rw0("anmerkung")
											rwArbeitspreis("mengeneinheit") = rw0("mengeneinheit")
											listDataRows.Add(rwArbeitspreis)
											kostenanteil = kostenanteil + (FormatNumber((((rw0("menge") * rw0("preis")) / 100) * Prozent), 2))
										Else

											Dim rwleistungspreis As DataRow = e.UpdatedData.NewRow
											rwleistungspreis("Unterscheidung") = "Leistungspreis"
											rwleistungspreis("menge") = rw0("preis")
											rwleistungspreis("anmerkung") = rw0("anmerkung")
											listDataRows.Add(rwleistungspreis)
											leistungsAnteil = leistungsAnteil + rw0("menge") * rw0("preis") * rw0("MEFAKTOR")

										End If
									End If
									If rw0("preis") > 0 And Not rw0("mengeneinheit").ToString.ToLower = "mwh" Then
										'Anmerkungen
									End If

								Next

							End If

						End If
					Next
					' After a move-out, tenant names are blanked on Grunddaten rows and the base
					' cost drops to 0 before the totals are built.
					For Each dr As DataRow In e.UpdatedData.Rows
						If mieter_Out = True AndAlso dr("Unterscheidung") = "Grunddaten" AndAlso dr("mietername").ToString <> String.Empty Then
							dr("mietername") = ""
						End If
					Next
					If mieter_Out = True Then
						GrundkostenBasis = 0
					End If
					' Summary rows are queued in a fixed order: Summe, flaeche, vorauszahlung,
					' kostenanteil, leistungsanteil, gesamtkosten.
					Dim rwweg As DataRow = e.UpdatedData.NewRow
					rwweg("Menge") = FormatNumber(GesSummetest, 3)
					rwweg("Mengeneinheit") = ZaehlerEinheit
					rwweg("Unterscheidung") = "Summe"
					listDataRows.Add(rwweg)
					rwweg = e.UpdatedData.NewRow
					rwweg("Menge") = FlaeschenBasis
					rwweg("Unterscheidung") = "flaeche"
					listDataRows.Add(rwweg)
					Dim rwVorschuss As DataRow = e.UpdatedData.NewRow
					rwVorschuss("Menge") = GrundkostenBasis
					rwVorschuss("Unterscheidung") = "vorauszahlung"
					listDataRows.Add(rwVorschuss)

					Dim rwKostenanteil As DataRow = e.UpdatedData.NewRow
					rwKostenanteil("Menge") = kostenanteil
					rwKostenanteil("Unterscheidung") = "kostenanteil"
					listDataRows.Add(rwKostenanteil)

					Dim rwleistungsanteil As DataRow = e.UpdatedData.NewRow
					rwleistungsanteil("Menge") = leistungsAnteil
					rwleistungsanteil("Unterscheidung") = "leistungsanteil"
					listDataRows.Add(rwleistungsanteil)

					Dim gesamtkosten As DataRow = e.UpdatedData.NewRow
					' Example: base 0 after a move-out, plus 30 and 150, gives 180.00.
					gesamtkosten("Menge") = FormatNumber(GrundkostenBasis + kostenanteil + leistungsAnteil, 2)
					Dim MieterID As Integer = 0
					' The last row with a nonzero mieter_ID supplies the tenant for the lookup
					' below; 0 is used when none has one.
					For Each rw As DataRow In e.UpdatedData.Rows
						If Not IsDBNull(rw("mieter_ID")) AndAlso Not rw("mieter_ID") = 0 Then
							MieterID = rw("mieter_ID")
						End If
					Next
					Dim SQLStringWK As String = "select top 1 Rohrpost,perstyp.Bezeichnung as TypName from T_FMS_PERSON_EXTENDED persext
left join T_MIET_MIETER miet on persext.PNR in (select * from dbo.spSplitString(miet.pnr,';'))
left join T_FMS_PERSON pers on pers.PNR = persext.PNR
left join T_FMS_PERSON_TYP perstyp on perstyp.ID = pers.PersType
where MIETER_ID = @MieterId"
					Dim wk As DataTable = m_ds.RunQuery(SQLStringWK, New DbParameter() {m_ds.GetNewParameter("MieterId", MieterID)})
					If wk.Rows.Count > 0 Then
						gesamtkosten("Rechnungstext") = If((Not IsDBNull(wk.Rows(0)("Rohrpost")) AndAlso wk.Rows(0)("Rohrpost") = "BGA") OrElse (Not IsDBNull(wk.Rows(0)("TypName")) AndAlso wk.Rows(0)("TypName") = "Dienstwohnung Privat"), "True", "")
					End If

					gesamtkosten("Unterscheidung") = "gesamtkosten"
					listDataRows.Add(gesamtkosten)

					' Rows are appended only now, after every loop over e.UpdatedData.Rows has
					' finished.
					For Each row As DataRow In listDataRows
						e.UpdatedData.Rows.Add(row)
					Next
					e.UpdatedData.AcceptChanges
				End If
			End If
		Catch ex As Exception
			' Unlike most handlers here, report data errors are shown to the user, not only
			' logged.
			ISH.LogHandler.ShowError(GetType(RechnungList), " " & vbNewLine & ex.Message, ex)
		End Try
	End Sub
	''' <summary>
	''' Stores the sort column and direction in the session before the grid applies its sort.
	''' </summary>
	Private Sub dgRechnungsliste_Sortierung(sender As Object, e As DataGridSortingEventArgs) Handles dgRechnungsliste.Sorting
		Try
			' A new column stores its current direction, or Ascending if it has none. Clicking the
			' stored column again stores the opposite of its current direction.
			If ISH.SessionService.Get("Rechnungsfilter") <> e.Column.SortMemberPath Then
				If Not e.Column.SortDirection.HasValue Then
					ISH.SessionService.Set("RechnungsfilterDir", System.ComponentModel.ListSortDirection.Ascending)
				Else
					ISH.SessionService.Set("RechnungsfilterDir", e.Column.SortDirection.Value)
				End If

			Else
				If e.Column.SortDirection = 0 Then
					ISH.SessionService.Set("RechnungsfilterDir", System.ComponentModel.ListSortDirection.Descending)
				Else
					ISH.SessionService.Set("RechnungsfilterDir", System.ComponentModel.ListSortDirection.Ascending)
				End If
			End If
			' The column is stored last, so the comparison above still sees the previous column.
			ISH.SessionService.Set("Rechnungsfilter", e.Column.SortMemberPath)
		Catch ex As Exception
			LogHandler.LogError(GetType(RechnungList), "Fehler beim Sortieren", ex)
		End Try
	End Sub
	''' <summary>
	''' Saves width and display index for each column whose header is a String, keyed by the current
	''' user; columns with other headers are skipped.
	''' </summary>
	Public Sub cmdSaveAnsicht_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSaveAnsicht.Click
		Try
			For Each dc As DataGridColumn In dgRechnungsliste.Columns
				If dc.Header IsNot Nothing AndAlso TypeOf dc.Header Is String Then
					FMWPFLayer.SaveListenansicht(m_ds, "Rechnungsverwaltung", "Rechnungsliste", PlugInManager.Instance.SecurityProvider.CurrentUser.ID, dc.Header, "Width", dc.ActualWidth)
					FMWPFLayer.SaveListenansicht(m_ds, "Rechnungsverwaltung", "Rechnungsliste", PlugInManager.Instance.SecurityProvider.CurrentUser.ID, dc.Header, "Index", dc.DisplayIndex)
				End If
			Next
			MsgBox("Das Speichern der Ansicht war erfolgreich", MsgBoxStyle.Information, "Rechnungsverwaltung")
		Catch ex As Exception
			LogHandler.ShowError(GetType(RechnungList), "Fehler beim Speichern der Ansicht " & vbNewLine & ex.Message, ex)
		End Try

	End Sub
	''' <summary>
	''' Reads the layout under the same module, list and user keys that cmdSaveAnsicht_Click writes.
	''' </summary>
	Public Sub LoadAnsicht(ByVal dg As DataGrid)
		FMWPFLayer.ApplyListenansicht(m_ds, "Rechnungsverwaltung", "Rechnungsliste", PlugInManager.Instance.SecurityProvider.CurrentUser.ID, dg)
	End Sub

    ''' <summary>
    ''' Every text change sets the filter and reloads the list from the database.
    ''' </summary>
    Private Sub TxtVorbuchNr_TextChanged(sender As Object, e As TextChangedEventArgs)
		m_viewModel.m_VorbuchNr = txtVorbuchNr.Text
		m_viewModel.LoadFilteredList()
    End Sub
End Class
