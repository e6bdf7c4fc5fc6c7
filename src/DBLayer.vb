' Reads and writes invoice data through an ISHDataSource; invoice headers and their positions
' share T_RV_RECHNUNGEN and are told apart by IsPos and ParentID. Saving a new invoice starts with
' InsertUpdateRechnung, whose key the position and extra-info writers then use as parent. The
' filter readers join lookup tables and finish rows in code. The list readers put an "Alle",
' "Bitte wählen" or "Keine" row first, and the filter readers take several of these as no
' restriction. Most methods log an exception and return False or Nothing instead of throwing.
Imports ISH
Imports ISH.XMLStructure

''' <summary>
''' Every method is Shared and all but ToIdList take the data source first, so no instance is needed
''' to call them.
''' </summary>
Public Class DBLayer
    ''' <summary>
    ''' Passed to CreateCategory both as the category name and as its last argument when
    ''' AddDocCategories registers the document category.
    ''' </summary>
    Public Const ProvidedName As String = "Rechnungsverwaltung"

    Public Const ProvidedNameBereich As String = "RechnungsverwaltungBereicheVerwalten"
    ''' <summary>
    ''' Category id that AddDocCategories creates; the word with id Doc is added under it.
    ''' </summary>
    Public Const DocCat As Integer = 1765
    Public Const Doc As Integer = 1

    Private m_rechnungstyp As EnumRechnungstyp

    ''' <summary>
    ''' Registers the category DocCat titled "Dokumente" and then the word Doc; the word is created
    ''' under DocCat, so the category call comes first.
    ''' </summary>
    Public Shared Sub AddDocCategories(ByVal ds As ISHDataSource)
        ISH.BLL.FMDocuments.CreateCategory(ds, DocCat, DBLayer.ProvidedName, "Dokumente", DBLayer.ProvidedName)

        ISH.BLL.FMDocuments.CreateWord(ds, DBLayer.DocCat, DBLayer.Doc, "DokumenteRechnungsverwaltung")
    End Sub

    ''' <summary>
    ''' Saves one invoice header into T_RV_RECHNUNGEN from the columns of tRechnung. Status Neu
    ''' inserts the row and fetches its new key; Bearbeiten updates the row with the same AutoID.
    ''' Any other status sends nothing to the database and still returns True. An exception is
    ''' logged and yields False.
    ''' </summary>
    Public Shared Function InsertUpdateRechnung(ByVal ds As ISHDataSource, ByRef tRechnung As DataRowView, ByVal Status As RechnungList.ModeEnumRechnung) As Boolean
        Try
            ' One InsertUpateManager collects all column values, and depending on Status it
            ' performs either the insert or the update at the end.
            Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "T_RV_Rechnungen")
            updateHandler.AddDataParameter("Projektnr", tRechnung.Item("Projektnr"))
            updateHandler.AddDataParameter("Bereich", tRechnung.Item("Bereich"))
            updateHandler.AddDataParameter("Rechnungstyp", tRechnung.Item("Rechnungstyp"))
            updateHandler.AddDataParameter("Bereichtext", tRechnung.Item("Bereichtext"))
            updateHandler.AddDataParameter("LiegID", tRechnung.Item("LiegID"))
            updateHandler.AddDataParameter("KostenstellenID", tRechnung.Item("KostenstellenID"))
            updateHandler.AddDataParameter("Rechnungsnr", tRechnung.Item("Rechnungsnr"))

            updateHandler.AddDataParameter("Rechnungsdatum", tRechnung.Item("Rechnungsdatum"))

            updateHandler.AddDataParameter("SatzartID", tRechnung.Item("SatzartID"))
            updateHandler.AddDataParameter("Vorbuchnr", tRechnung.Item("Vorbuchnr"))
            updateHandler.AddDataParameter("FirmenID", tRechnung.Item("FirmenID"))
            updateHandler.AddDataParameter("Bemerkung", tRechnung.Item("Bemerkung"))
            updateHandler.AddDataParameter("Kreditoren", tRechnung.Item("Kreditoren"))
            updateHandler.AddDataParameter("Rechnungstext", tRechnung.Item("Rechnungstext"))

            updateHandler.AddDataParameter("Valutadatum", tRechnung.Item("Valutadatum"))

            updateHandler.AddDataParameter("Nettobetrag", tRechnung.Item("Nettobetrag"))
            updateHandler.AddDataParameter("Mwst", tRechnung.Item("Mwst"))
            updateHandler.AddDataParameter("Bruttobetrag", tRechnung.Item("Bruttobetrag"))

            ' The row is read as "SkontoNettobetrag"; DataRowView column lookup ignores case when
            ' the name is unique, so this reads the same column the parameter name refers to.
            updateHandler.AddDataParameter("SkontoNettoBetrag", tRechnung.Item("SkontoNettobetrag"))
            updateHandler.AddDataParameter("Skonto", tRechnung.Item("Skonto"))

            updateHandler.AddDataParameter("Anweisungsbetrag", tRechnung.Item("Anweisungsbetrag"))
            updateHandler.AddDataParameter("IVAOInr", tRechnung.Item("IVAOInr"))
            updateHandler.AddDataParameter("Genehmigungsart", tRechnung.Item("Genehmigungsart"))
            updateHandler.AddDataParameter("DatumReAusgang", tRechnung.Item("DatumReAusgang"))
            updateHandler.AddDataParameter("Abteilung", tRechnung.Item("Abteilung"))
            updateHandler.AddDataParameter("Haftruecklass", tRechnung.Item("Haftruecklass"))
            updateHandler.AddDataParameter("Per", tRechnung.Item("Per"))
            updateHandler.AddDataParameter("Bankverbindung", tRechnung.Item("Bankverbindung"))
            updateHandler.AddDataParameter("DatumGarantie", tRechnung.Item("DatumGarantie"))
            updateHandler.AddDataParameter("Bauschaden", tRechnung.Item("Bauschaden"))
            updateHandler.AddDataParameter("Sachbearbeiter", tRechnung.Item("Sachbearbeiter"))
            ' The change stamp is set on every save, insert or update, from the client clock and
            ' the current user's ID.
            updateHandler.AddDataParameter("CHDAT", Now)
            updateHandler.AddDataParameter("CHUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
            updateHandler.AddDataParameter("Prozent", tRechnung.Item("Prozent"))
            updateHandler.AddDataParameter("ProzentBauschaden", tRechnung.Item("ProzentBauschaden"))
            updateHandler.AddDataParameter("Manuell", tRechnung.Item("Manuell"))

            updateHandler.AddDataParameter("VorbuchNrJahr", tRechnung.Item("VorbuchNrJahr"))
            updateHandler.AddDataParameter("Firmenname", tRechnung.Item("Firmenname")) 'manuelle Eingabe
            updateHandler.AddDataParameter("FirmaIntern", tRechnung.Item("FirmaIntern"))
            updateHandler.AddDataParameter("SkontoBruttoBetrag", tRechnung.Item("SkontoBruttoBetrag"))
            updateHandler.AddDataParameter("Sofortmassnahmen", tRechnung.Item("Sofortmassnahmen"))
            updateHandler.AddDataParameter("KostenartID", tRechnung.Item("KostenartID"))
            updateHandler.AddDataParameter("Konto_UID", tRechnung.Item("Konto_UID"))


            updateHandler.AddDataParameter("RechnungsEingangsdatum", tRechnung.Item("RechnungsEingangsdatum"))
            ' Creation stamp only for new rows, so an update keeps the original creator and date.
            If Status = RechnungList.ModeEnumRechnung.Neu Then
                updateHandler.AddDataParameter("CRDAT", Now)
                updateHandler.AddDataParameter("CRUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
                updateHandler.PerformInsert()
                ' The new key is written back into the caller's row so that
                ' InsertUpdateRechnungPosition and InsertUpdateRechnungZusatzInfo can be called
                ' afterwards. Both read rechnung.Item("AutoID") as the parent id. It is the highest
                ' key this user created, so another user's invoice saved meanwhile is not taken.
                tRechnung.Item("autoid") = ds.GetFirstRow("select max(autoid) from T_RV_RECHNUNGEN where CRUID = @CRUID", New System.Data.Common.DbParameter() {ds.GetNewParameter("CRUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)})(0)
            ElseIf Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                ' The row's current AutoID selects the one header to update.
                updateHandler.AddWhereParameter("AutoiD", tRechnung.Item("AutoID"))
                updateHandler.PerformUpdate()
            End If
            ' Also reached when Status is neither Neu nor Bearbeiten, in which case nothing was
            ' written.
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Einfügen einer Rechnung", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the extra-info rows of one invoice according to each row's RowState. Added rows are
    ''' inserted under rechnung's AutoID, Modified rows are updated by their ID and Deleted rows are
    ''' removed, while Unchanged rows are skipped. A Nothing table counts as success. A failed
    ''' delete returns False at once and leaves the remaining rows unprocessed; an exception is
    ''' logged and also returns False.
    ''' </summary>
    Public Shared Function InsertUpdateRechnungZusatzInfo(ByVal ds As ISHDataSource, ByVal zusatzInfo As DataTable, ByVal rechnung As DataRowView) As Boolean
        Try
            If zusatzInfo IsNot Nothing Then
                For Each row As DataRow In zusatzInfo.Rows
                    Select Case row.RowState
                        Case DataRowState.Added, DataRowState.Modified

                            ' A fresh handler per row, since each row carries its own parameter
                            ' set and target row.
                            Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "T_RV_ZUSATZINFO")



                            updateHandler.AddDataParameter("Info", row.Item("Info"))
                            updateHandler.AddDataParameter("Wert", row.Item("Wert"))

                            updateHandler.AddDataParameter("Datum", row.Item("Datum"))
                            updateHandler.AddDataParameter("Person", row.Item("Person"))

                            updateHandler.AddDataParameter("Bemerkung", row.Item("Bemerkung"))
                            updateHandler.AddDataParameter("Sort", row.Item("Sort"))
                            ' The change stamp applies to both inserts and updates.
                            updateHandler.AddDataParameter("CHDAT", Now)
                            updateHandler.AddDataParameter("CHUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
                            If row.RowState = DataRowState.Added Then
                                updateHandler.AddDataParameter("CRDAT", Now)
                                updateHandler.AddDataParameter("CRUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
                                ' The parent link is set only on insert; an update leaves the
                                ' stored RechnungsID as it is.
                                updateHandler.AddDataParameter("RechnungsID", rechnung.Item("AutoID"))
                                updateHandler.PerformInsert()
                            ElseIf row.RowState = DataRowState.Modified Then
                                updateHandler.AddWhereParameter("ID", row.Item("ID"))
                                updateHandler.PerformUpdate()
                            End If
                        Case DataRowState.Deleted
                            ' The current values of a Deleted row cannot be read, so the delete
                            ' helper uses the Original version of ID; its False ends the whole
                            ' save with False.
                            If Not DBLayer.DeleteRechnungsInfoByID(ds, row) Then Return False
                    End Select
                Next
            End If
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Einfügen einer Rechnung", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Links rows to orders in ATV_Pos_Rechnung. For each row whose AutoID and auftragid are both
    ''' set, every existing link of that AutoID is deleted and a single new one inserted, so
    ''' repeated saves replace the link instead of adding another. Rows missing either value keep
    ''' their old links. RowState is not consulted, so every row is processed on each call. Errors
    ''' appear in a message box instead of the log and return False.
    ''' </summary>
    Public Shared Function InsertUpdateRechnungPos(ByVal ds As ISHDataSource, ByVal Position As DataTable, ByVal rechnung As DataRowView) As Boolean
        Try
            For Each row As DataRow In Position.Rows
                If row("AutoID") IsNot Nothing AndAlso Not IsDBNull(row("AutoID")) _
                    AndAlso row("auftragid") IsNot Nothing AndAlso Not IsDBNull(row("auftragid")) Then

                    Dim sqlstring As String
                    ' Removing the old links first means a row changed from order 4 to order 9
                    ' ends with only the link to 9.
                    sqlstring = "Delete from ATV_Pos_Rechnung where RechnungsID = " & row("AutoID")
                    ds.ExcecuteNonQuery(sqlstring)

                    Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "ATV_Pos_Rechnung")
                    ' CInt turns the row values into Integer; a value that cannot convert throws
                    ' and ends in the message box.
                    updateHandler.AddDataParameter("PosID", CInt(row("auftragid")))
                    updateHandler.AddDataParameter("RechnungsID", CInt(row("AutoID")))
                    updateHandler.PerformInsert()
                End If
            Next
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same RowState pattern as InsertUpdateRechnungZusatzInfo, applied to the default extra-info
    ''' rows of one invoice type. Added rows are inserted with RechnungstypId, Modified rows are
    ''' updated by AutoID and Deleted rows are removed. A Nothing table returns True.
    ''' </summary>
    Public Shared Function InsertUpdateRechnungZusatzInfoDefault(ByVal ds As ISHDataSource, ByVal zusatzInfoDefault As DataTable, ByVal rechnungsTypeId As Integer) As Boolean
        Try
            If zusatzInfoDefault IsNot Nothing Then
                For Each row As DataRow In zusatzInfoDefault.Rows
                    Select Case row.RowState
                        Case DataRowState.Added, DataRowState.Modified

                            Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "T_RV_ZUSATINFO_DEFAULT")



                            updateHandler.AddDataParameter("Info", row.Item("Info"))
                            updateHandler.AddDataParameter("Sort", row.Item("Sort"))
                            updateHandler.AddDataParameter("CHDAT", Now)
                            updateHandler.AddDataParameter("CHUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
                            If row.RowState = DataRowState.Added Then
                                ' The type link is set only on insert, so updating a default never
                                ' moves it to another type.
                                updateHandler.AddDataParameter("RechnungstypId", rechnungsTypeId)
                                updateHandler.AddDataParameter("CRDAT", Now)
                                updateHandler.AddDataParameter("CRUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
                                updateHandler.PerformInsert()
                            ElseIf row.RowState = DataRowState.Modified Then
                                updateHandler.AddWhereParameter("AutoID", row.Item("AutoID"))
                                updateHandler.PerformUpdate()
                            End If
                        Case DataRowState.Deleted
                            ' Deleted rows go to DeleteRechnungsInfoDefaultByID, which reads the
                            ' Original AutoID because the current version of a deleted row is
                            ' unreadable.
                            If Not DBLayer.DeleteRechnungsInfoDefaultByID(ds, row) Then Return False
                    End Select
                Next
            End If
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Einfügen einer Rechnung", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the single T_RV_RECHNUNGEN row whose AutoID equals the view's AutoID. The statement
    ''' touches no other table and no row that has this value as ParentID. Errors are logged and
    ''' return False.
    ''' </summary>
    Public Shared Function DeleteRechnungByAutoID(ByVal ds As ISHDataSource, ByVal tRechnung As DataRowView) As Boolean
        Try
            Dim sqlstring As String
            sqlstring = "delete from t_rv_rechnungen where autoid=" & tRechnung("AutoID")
            ds.ExcecuteNonQuery(sqlstring)
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Löschen einer Rechnung", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one extra-info row by its ID. The ID is read from the Original version, so the
    ''' method accepts rows already marked Deleted in the DataTable, as
    ''' InsertUpdateRechnungZusatzInfo passes them.
    ''' </summary>
    Public Shared Function DeleteRechnungsInfoByID(ByVal ds As ISHDataSource, ByVal tInfo As DataRow) As Boolean
        Try
            Dim sqlstring As String
            sqlstring = "delete from T_RV_ZUSATZINFO where ID=" & tInfo("ID", DataRowVersion.Original)
            ds.ExcecuteNonQuery(sqlstring)
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Löschen einer Rechnungsinformation", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counterpart for default extra-info rows, keyed by AutoID from the Original version so that
    ''' rows in Deleted state can be passed.
    ''' </summary>
    Public Shared Function DeleteRechnungsInfoDefaultByID(ByVal ds As ISHDataSource, ByVal tInfo As DataRow) As Boolean
        Try
            Dim sqlstring As String
            sqlstring = "delete from T_RV_ZUSATINFO_DEFAULT where AutoID=" & tInfo("AutoID", DataRowVersion.Original)
            ds.ExcecuteNonQuery(sqlstring)
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Löschen einer Rechnungsinformation", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves invoice positions, which are rows of T_RV_RECHNUNGEN with IsPos 1 and parentid set to
    ''' rechnung's AutoID. With IsCopy every row is inserted as a new position regardless of
    ''' RowState, and nothing is updated or deleted. Without it, Added rows are inserted, Modified
    ''' rows are updated by autoid, Deleted rows are removed by their original autoid and Unchanged
    ''' rows are skipped. A Nothing table returns True; an exception is logged and yields False.
    ''' </summary>
    Public Shared Function InsertUpdateRechnungPosition(ByVal ds As ISHDataSource, ByVal Position As DataTable, ByVal rechnung As DataRowView, ByVal IsCopy As Boolean) As Boolean
        Try
            If Position IsNot Nothing Then
                For Each row As DataRow In Position.Rows
                    ' Copy mode gives every row fresh creation stamps and rechnung as parent, so
                    ' positions read from one invoice become new rows of another.
                    If IsCopy Then
                        Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "T_RV_RECHNUNGEN")

                        updateHandler.AddDataParameter("Rechnungstext", row.Item("Rechnungstext"))

                        updateHandler.AddDataParameter("Nettobetrag", row.Item("Nettobetrag"))
                        updateHandler.AddDataParameter("Mwst", row.Item("Mwst"))
                        updateHandler.AddDataParameter("Bruttobetrag", row.Item("Bruttobetrag"))

                        updateHandler.AddDataParameter("Bemerkung", row.Item("Bemerkung"))

                        updateHandler.AddDataParameter("KostenstellenID", row.Item("KostenstellenID"))
                        updateHandler.AddDataParameter("SatzartID", row.Item("SatzartID"))

                        ' IsPos 1 is what separates a position from a header: the header readers
                        ' filter on ispos is null and GetPositionenByRechnungsID filters on ispos
                        ' = 1.
                        updateHandler.AddDataParameter("IsPos", 1)

                        updateHandler.AddDataParameter("CHDAT", Now)
                        updateHandler.AddDataParameter("CHUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)

                        updateHandler.AddDataParameter("CRDAT", Now)
                        updateHandler.AddDataParameter("CRUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)

                        updateHandler.AddDataParameter("parentid", rechnung.Item("AutoID"))
                        updateHandler.PerformInsert()
                    Else

                        Select Case row.RowState
                            Case DataRowState.Added, DataRowState.Modified

                                Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "T_RV_RECHNUNGEN")

                                updateHandler.AddDataParameter("Rechnungstext", row.Item("Rechnungstext"))

                                updateHandler.AddDataParameter("Nettobetrag", row.Item("Nettobetrag"))
                                updateHandler.AddDataParameter("Mwst", row.Item("Mwst"))
                                updateHandler.AddDataParameter("Bruttobetrag", row.Item("Bruttobetrag"))

                                updateHandler.AddDataParameter("Bemerkung", row.Item("Bemerkung"))

                                updateHandler.AddDataParameter("KostenstellenID", row.Item("KostenstellenID"))
                                updateHandler.AddDataParameter("SatzartID", row.Item("SatzartID"))

                                updateHandler.AddDataParameter("IsPos", 1)

                                updateHandler.AddDataParameter("CHDAT", Now)
                                updateHandler.AddDataParameter("CHUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)


                                If row.RowState = DataRowState.Added Then
                                    updateHandler.AddDataParameter("CRDAT", Now)
                                    updateHandler.AddDataParameter("CRUID", ISHPlugIn.LROOESecurityProvider.CurrentUser.ID)
                                    ' parentid is set only for new positions; an update keeps the
                                    ' stored parent.
                                    updateHandler.AddDataParameter("parentid", rechnung.Item("AutoID"))
                                    updateHandler.PerformInsert()
                                ElseIf row.RowState = DataRowState.Modified Then
                                    ' Modified positions are matched on their own autoid.
                                    updateHandler.AddWhereParameter("autoid", row.Item("autoid"))
                                    updateHandler.PerformUpdate()
                                End If
                            Case DataRowState.Deleted
                                ' The Original autoid is converted to the Integer parameter; a
                                ' failed delete returns False and skips the remaining rows.
                                If Not DBLayer.DeleteRechnungsPositionByRechnungsAutoid(ds, row("autoid", DataRowVersion.Original)) Then Return False

                        End Select
                    End If


                Next
            End If

            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Einfügen einer Rechnung", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the T_RV_RECHNUNGEN row with that autoid. The statement does not check IsPos, so the
    ''' same call removes a header row if given a header's key.
    ''' </summary>
    Public Shared Function DeleteRechnungsPositionByRechnungsAutoid(ByVal ds As ISHDataSource, ByVal RechnungsAutoid As Integer) As Boolean
        Try
            Dim sqlstring As String
            sqlstring = "delete from T_RV_RECHNUNGEN where autoid=" & RechnungsAutoid
            ds.ExcecuteNonQuery(sqlstring)

            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Löschen der Position", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the first project row with that number, or Nothing after logging an error. Single
    ''' quotes are doubled so the value stays inside the SQL literal, e.g. O'B becomes 'O''B'.
    ''' </summary>
    Public Shared Function GetProjektInfoByProjektnr(ByVal ds As ISHDataSource, ByVal projektnr As String) As DataRow
        Try
            Dim sqlstring As String

            sqlstring = "select * from t_baup_projektdaten where projektnr='" & Replace(projektnr, "'", "''") & "'"

            Return ds.GetFirstRow(sqlstring)

        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Projektinfo", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns invoice headers with project, company, Satzart, type, user and cost-type details
    ''' joined in. A non-empty ReportIDs limits the result to those AutoIDs and adds property and
    ''' object columns; an empty one returns all headers. dtVon and dtBis bound VorbuchNrJahr
    ''' inclusively unless empty or "Bitte wählen". Duplicate rows from the joins are dropped in
    ''' code, and cntRechnung and Firmenname are rewritten for display. Errors are logged and return
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetAlleRechnungen(ByVal ds As ISHDataSource, ReportIDs As String, dtVon As String, dtBis As String) As DataView
        Try
            Dim sqlstring As String

            sqlstring = ""
            sqlstring += "select" & vbNewLine
            ' Style 104 in convert gives dd.mm.yyyy text, so these date columns reach the caller
            ' as strings, not dates.
            sqlstring += "   Rechnung.AutoID, Rechnung.Rechnungstyp, Rechnung.ProjektNr, Rechnung.Bereich, Rechnung.Bereichtext, Rechnung.LiegID, Rechnung.KostenstellenID, Rechnung.RechnungsNr, convert(nvarchar,rechnungsdatum,104) as Rechnungsdatum," & vbNewLine
            sqlstring += "    Rechnung.Auftragsnr, Rechnung.SatzartID, Rechnung.VorbuchNr, Rechnung.Kreditoren, Rechnung.FirmenID, Rechnung.Bemerkung, Rechnung.Rechnungstext, convert(nvarchar,Rechnung.Valutadatum,104) as Valutadatum, Rechnung.Nettobetrag," & vbNewLine
            sqlstring += vbTab & "Rechnung.Mwst, Rechnung.Bruttobetrag, Rechnung.SkontoNettobetrag, Rechnung.Skonto, Rechnung.Anweisungsbetrag, Rechnung.IVAOInr, Rechnung.Genehmigungsart, convert(nvarchar,DatumReAusgang,104) as DatumReAusgang, Abteilung, Haftruecklass, Prozent," & vbNewLine
            sqlstring += vbTab & "convert(nvarchar, Per,104) as Per, Bankverbindung,convert(nvarchar,DatumGarantie,104) as DatumGarantie, Bauschaden, ProzentBauschaden, Sachbearbeiter, SachbearbeiterPNR, " & vbNewLine
            sqlstring += "    Rechnung.CRDAT, Rechnung.CRUID, Rechnung.CHDAT, Rechnung.CHUID, Rechnung.Manuell, Rechnung.VorbuchNrJahr, Rechnung.Firmenname, Rechnung.FirmaIntern, Rechnung.SkontoBruttoBetrag, Rechnung.Sofortmassnahmen," & vbNewLine
            ' Report is an empty text column; the joined descriptive columns are NULL wherever a
            ' left join finds no match.
            sqlstring += "baup.Projektname,firma.Firma as FirmennameCombo,t_rv_satzarten.SatzartText,stammdaten.Symbol,stammdaten.Beschreibung,typen.Rechnungstyp as Rechnungstypbeschreibung,'' as Report,Bereich as Symbol,rechnung.liegid as RKVID " & vbNewLine
            ' These two columns come from joins that are added only when ReportIDs is set. This
            ' condition and the one before the join block must stay in step, or the query names
            ' tables it never joined.
            If ReportIDs <> String.Empty Then sqlstring += ",t_liegenschaft.wirtschaftskoerper,T_OBJEKT.BEZ as objektbez"
            sqlstring += ",rtrim(ident) as ident" & vbNewLine
            sqlstring += ",stammdaten.Auftragssumme,stammdaten.Auftragssumme2,firma.Adresse as firma1Adr,firma.PLZ as Firma1PLZ,firma.Ort as Firma1Ort,firma2.Adresse as firma2Adr,firma2.PLZ as Firma2PLZ,firma2.Ort as Firma2Ort" & vbNewLine
            sqlstring += ",stammdaten.BewilligteSumme,stammdaten.BewilligungDurch,stammdaten.BewilligteSumme2,stammdaten.BewilligungDurch2,rechnung.Firmenname as FirmennameManuelleEingabe" & vbNewLine
            ' The docid of a linked document as text, or "0" when there is none; the loop below
            ' turns it into Ja or Nein.
            sqlstring += ",convert(nvarchar,isnull(ext.docid,0)) as cntRechnung" & vbNewLine
            sqlstring += ",ixuser.name as LetzteAenderungVon,isnull(firma.firma,rechnung.firmenname) as FirmennameAnzeige,firma.Geloescht" & vbNewLine
            sqlstring += ",rechnung.KONTO_UID,rechnung.KostenartID,arten.kostenart, rechnung.IsQuittiert" & vbNewLine
            sqlstring += " from t_rv_rechnungen rechnung" & vbNewLine
            sqlstring += "left join t_baup_projektdaten baup on rechnung.projektnr = baup.Projektnr" & vbNewLine
            sqlstring += "left join t_rv_satzarten on t_rv_satzarten.satzartid = rechnung.satzartid" & vbNewLine
            sqlstring += "left join T_FIRMENVERWALTUNG firma on firma.AutoId = rechnung.firmenid" & vbNewLine
            sqlstring += "left join T_BAUP_PROJEKTSTAMMDATEN stammdaten on stammdaten.Projektnr = baup.Projektnr and stammdaten.symbol=rechnung.bereich" & vbNewLine
            sqlstring += "left join T_RV_RECHNUNGSTYPEN typen on typen.AutoID = rechnung.Rechnungstyp" & vbNewLine
            sqlstring += "left join T_FIRMENVERWALTUNG firma2 on stammdaten.Firma2 = firma2.AutoId" & vbNewLine
            sqlstring += "left join T_FMS_Person pers on pers.PNR = rechnung.Sachbearbeiter and DVERNR = 1" & vbNewLine
            sqlstring += "left join ixuser on ixuser.id=rechnung.chuid" & vbNewLine
            sqlstring += "left join t_rv_kostenarten arten on arten.autoid = rechnung.kostenartid" & vbNewLine
            ' Documents are matched by comparing the invoice key as text with rkv_id. Each
            ' matching document adds another row for the same invoice, which is why duplicates are
            ' removed after the query.
            sqlstring += "left join t_doc_ext ext on ext.rkv_id = convert(nvarchar,rechnung.autoid) and CategoryID=2060 and wid=10" & vbNewLine

            If ReportIDs <> String.Empty Then
                sqlstring += "left join t_liegenschaft on t_liegenschaft.liegid=rechnung.liegid" & vbNewLine
                ' LiegID is split by position: characters 1 to 6 give the property and characters
                ' 8 to 10 the object, so an id like 123456-789 joins LIEGID 123456 and OBJID 789.
                sqlstring += "left join T_OBJEKT on T_OBJEKT.OBJID = SUBSTRING(rechnung.liegid,8,3) and T_OBJEKT.LIEGID = SUBSTRING(rechnung.liegid,1,6)" & vbNewLine
                ' ToIdList rebuilds the list from parsed numbers, so only integers and commas
                ' reach the query; a non-numeric part throws and the method returns Nothing.
                sqlstring += " where  rechnung.autoid in (" & ToIdList(ReportIDs) & ")" & vbNewLine
            Else
                ' 1=1 lets every following condition start with "and" in both branches.
                sqlstring += "where 1=1" & vbNewLine
            End If

            ' The year is compared as text and both bounds are inclusive; "Bitte wählen" is the
            ' first entry GetAlleVorbuchnrJahr adds, so choosing it means no bound.
            If dtVon <> String.Empty AndAlso dtVon <> "Bitte wählen" Then sqlstring += "and vorbuchnrjahr >= '" & Replace(dtVon, "'", "''") & "'" & vbNewLine
            If dtBis <> String.Empty AndAlso dtBis <> "Bitte wählen" Then sqlstring += "and vorbuchnrjahr <= '" & Replace(dtBis, "'", "''") & "'" & vbNewLine
            ' Keeps headers only; positions have IsPos set.
            sqlstring += "and ispos is null" & vbNewLine

            ' Rows to drop are gathered first and removed after the loop, because removing rows
            ' from a DataRowCollection while it is enumerated throws.
            Dim dtRemove As New ArrayList
            Dim existiert As New Generic.List(Of Integer)
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            For Each row As DataRow In dtTemp.Rows
                ' The first row of each autoid is kept and later ones are removed; e.g. an invoice
                ' with two documents returns two rows, and only the first survives together with
                ' its docid.
                If existiert.Contains(row("autoid")) Then
                    dtRemove.Add(row)
                Else
                    existiert.Add(row("autoid"))
                End If

                ' cntRechnung holds text here, and late binding converts it for the comparison
                ' with 0, so "57" gives Ja and "0" gives Nein.
                If row("cntRechnung") > 0 Then
                    row("cntRechnung") = "Ja"
                Else
                    row("cntRechnung") = "Nein"
                End If
                ' Geloescht is NULL when no company matched, so it is checked for DBNull before
                ' the comparison; inactive companies get " (inaktiv) " appended to Firmenname.
                If Not IsDBNull(row("geloescht")) AndAlso row("Geloescht") = 1 Then
                    row("Firmenname") = row("firmenname").ToString & " (inaktiv) "
                End If
            Next
            For Each dr As DataRow In dtRemove
                dtTemp.Rows.Remove(dr)
            Next
            Return dtTemp.DefaultView

        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Rechnungen", ex)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the invoice headers that pass every given filter, newest first, plus an
    ''' auftragsnrtxt column listing the order numbers linked to the header and to its positions.
    ''' Each filter has an off value: Alle true or an enum value other than Baurechnung and
    ''' Rechnung, "-1" or "Alle", an empty string, SatzartID 0, FirmenID -1 and Quittiert -1. Offen
    ''' and Geschlossen are optional and, if both are set, exclude every row. Errors go to
    ''' LogHandler.ShowError and return Nothing.
    ''' </summary>
    Public Shared Function GetRechnungenByFilter(ByVal ds As ISHDataSource, ByVal VorbuchnrJahr As String, Rechnungstyp As EnumRechnungstyp, Offen As Boolean,
                                                Geschlossen As Boolean, Alle As Boolean, LIEGID As String, RechnungstypString As String, SatzartID As Integer,
                                                 ByVal FirmaIntern As String, Sofortmassnahmen As String, FirmenID As Integer, Quittiert As Integer, VorbuchNr As String) As DataView
        Try
            Dim sqlstring As String

            sqlstring = ""
            sqlstring += "select rechnung.*,"
            sqlstring += "baup.Projektname,firma.Firma as Firmenname,t_rv_satzarten.SatzartText,stammdaten.Symbol,stammdaten.Beschreibung,typen.Rechnungstyp as Rechnungstypbeschreibung,'' as Report " & vbNewLine
            sqlstring += ",lieg.Wirtschaftskoerper,lieg.Wirtschaftskoerper +  ' (' + lieg.LIEGID + ')' as Liegenschaft,lieg.LIEGID,rechnung.liegid as RKVID," & vbNewLine
            ' Documents are counted per invoice in a grouped subquery, so each invoice meets at
            ' most one count row and the Ja/Nein text is built in SQL, unlike in
            ' GetAlleRechnungen.
            sqlstring += "case when isnull(reDocCnt.cnt,0) > 0 then 'Ja' else 'Nein' end as cntRechnung" & vbNewLine
            sqlstring += ",ixuser.name as LetzteAenderungVon,isnull(firma.firma,rechnung.firmenname) as FirmennameAnzeige,firma.Geloescht,rtrim(ident) as ident" & vbNewLine
            sqlstring += ",rechnung.KostenartID,arten.kostenart" & vbNewLine
            ' Each link row for the invoice yields its own output row, and no duplicate removal
            ' follows.
            sqlstring += ",PosRech.posid as  PositionsID" & vbNewLine
            ' Quittiert is computed here for display; the Quittiert parameter below filters on
            ' IsQuittiert itself.
            sqlstring += ", case " & vbNewLine
            sqlstring += "when isquittiert is null then 0 " & vbNewLine
            sqlstring += "when IsQuittiert = '' then 0" & vbNewLine
            sqlstring += "else 1" & vbNewLine
            sqlstring += "end as Quittiert" & vbNewLine
            sqlstring += " from t_rv_rechnungen rechnung" & vbNewLine
            sqlstring += "left join t_baup_projektdaten baup on rechnung.projektnr = baup.Projektnr" & vbNewLine
            sqlstring += "left join t_rv_satzarten on t_rv_satzarten.satzartid = rechnung.satzartid" & vbNewLine
            sqlstring += "left join T_FIRMENVERWALTUNG firma on firma.AutoId = rechnung.firmenid" & vbNewLine
            sqlstring += "left join T_BAUP_PROJEKTSTAMMDATEN stammdaten on stammdaten.Projektnr = baup.Projektnr and stammdaten.symbol=rechnung.bereich" & vbNewLine
            sqlstring += "left join T_RV_RECHNUNGSTYPEN typen on typen.AutoID = rechnung.Rechnungstyp" & vbNewLine
            ' Properties are joined on the first six characters of LiegID, so the LIEGID filter
            ' below matches every invoice whose LiegID starts with that property.
            sqlstring += "left join T_LIEGENSCHAFT lieg on lieg.LIEGID = left(rechnung.LiegID,6)" & vbNewLine
            sqlstring += "left join T_FMS_Person pers on pers.PNR = rechnung.Sachbearbeiter and DVERNR = 1" & vbNewLine
            sqlstring += "left join ixuser on ixuser.id=rechnung.chuid" & vbNewLine
            sqlstring += "left join (select rkv_id reid,count(wid) cnt from t_doc_ext where CategoryID=2060 and wid=10  group by RKV_ID) as reDocCnt on convert(nvarchar(max),rechnung.autoid) = reDocCnt.reid" & vbNewLine
            sqlstring += "left join t_rv_kostenarten arten on arten.autoid = rechnung.kostenartid" & vbNewLine
            sqlstring += "left join atv_pos_rechnung PosRech on PosRech.rechnungsid=rechnung.AutoID" & vbNewLine

            sqlstring += "where ispos is null " & vbNewLine
            ' Alle turns off only this enum-based type restriction; RechnungstypString below is
            ' applied independently.
            If Rechnungstyp = EnumRechnungstyp.Baurechnung And Not Alle Then
                sqlstring += " and rechnung.rechnungstyp in (select  autoid from t_rv_rechnungstypen where rechnungstyp='Baurechnung')" & vbNewLine
            ElseIf Rechnungstyp = EnumRechnungstyp.Rechnung And Not Alle Then
                sqlstring += " and rechnung.rechnungstyp in (select autoid from t_rv_rechnungstypen where rechnungstyp='Rechnung')" & vbNewLine
            End If

            ' Open means DatumReAusgang and Abteilung are both empty or NULL; closed means both
            ' are filled. An invoice with only one of them filled is neither open nor closed.
            If Offen Then
                sqlstring += "and (len(DatumReAusgang) = 0 or DatumReAusgang is null) and (len(abteilung) = 0 or Abteilung is null)" & vbNewLine

            End If
            If Geschlossen Then
                sqlstring += "and len(DatumReAusgang) > 0 and len(abteilung) > 0" & vbNewLine
            End If
            ' "Alle" is the first entry of GetVorbuchnrJahrFilter; "-1" is the other value that
            ' skips the year filter.
            If VorbuchnrJahr <> "-1" AndAlso VorbuchnrJahr <> "Alle" Then sqlstring += "and vorbuchnrjahr='" & Replace(VorbuchnrJahr, "'", "''") & "'" & vbNewLine
            If LIEGID <> String.Empty Then sqlstring += "and lieg.liegid='" & Replace(LIEGID, "'", "''") & "'" & vbNewLine

            ' Filters by type name; "Alle" is the first entry of GetRechnungstypen. This condition
            ' is combined with the enum restriction above by and.
            If RechnungstypString <> String.Empty AndAlso RechnungstypString <> "Alle" Then sqlstring += " and rechnung.rechnungstyp in (select  autoid from t_rv_rechnungstypen where rechnungstyp='" & Replace(RechnungstypString, "'", "''") & "')" & vbNewLine
            ' SatzartID 0 is the value of the "Alle" entry from GetSatzarten. Otherwise an invoice
            ' matches when its own Satzart equals the id or any of its positions has it; e.g. id 5
            ' finds a header with Satzart 3 that owns a position with 5.
            If SatzartID <> 0 Then
                sqlstring += "
								and 
								(
									rechnung.satzartid = '" & SatzartID & "'
									Or
									(
										'" & SatzartID & "' in	
										(
											Select temp1.SatzartID 
											From t_rv_rechnungen temp1
											Where temp1.ParentID = rechnung.AutoID and temp1.ispos is not null
										)
									)
								)
								"
            End If

            ' "Alle" is the first entry of GetInterneFirmen.
            If FirmaIntern <> String.Empty AndAlso FirmaIntern <> "Alle" Then sqlstring += "and FirmaIntern ='" & Replace(FirmaIntern, "'", "''") & "'" & vbNewLine
            ' -1 means no company filter; the id is an Integer, so it is appended as a number.
            If FirmenID <> -1 AndAlso FirmenID.ToString <> "Alle" Then sqlstring += "and  rechnung.firmenid =" & FirmenID & vbNewLine
            If Sofortmassnahmen <> String.Empty Then sqlstring += " and sofortmassnahmen='" & Replace(Sofortmassnahmen, "'", "''") & "'" & vbNewLine
            ' Quittiert -1 means no filter, 1 keeps rows stored as 1 and 2 keeps rows stored as 0
            ' or NULL; any other value adds nothing.
            If Not Quittiert = -1 Then
                If Quittiert = 1 Then
                    sqlstring += " and IsQuittiert = 1" & vbNewLine
                ElseIf Quittiert = 2 Then
                    sqlstring += " and (IsQuittiert = 0 or IsQuittiert is null)" & vbNewLine
                End If
            End If
            ' Prefix match: "12" finds VorbuchNr 12 and 1234. Only quotes are escaped, so % or _
            ' in the input act as LIKE wildcards.
            If VorbuchNr <> "" Then sqlstring += " and VorbuchNr like ('" & Replace(VorbuchNr, "'", "''") & "%')" & vbNewLine

            ' Newest created first.
            sqlstring += " order by crdat desc" & vbNewLine

            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            ' auftragsnrtxt is not part of the query and is filled from the link data below; rows
            ' without links keep DBNull.
            dtTemp.Columns.Add("auftragsnrtxt", GetType(String))

            ' A second, unfiltered query lists every invoice or position row that is linked to an
            ' order, with its parentid and order number.
            sqlstring = "select rv.AutoID,rv.parentid,a.Auftragsnummer,a.Kurztitel,a.Langtitel" & vbNewLine
            sqlstring += "from T_RV_RECHNUNGEN rv" & vbNewLine
            sqlstring += "inner join ATV_Pos_Rechnung atvre on rv.AutoID = atvre.RechnungsID" & vbNewLine
            sqlstring += "inner join ATV_Auftrag a on atvre.PosID = a.ID" & vbNewLine

            Dim dtAun As DataTable = ds.RunQuery(sqlstring)
            ' dict maps an autoid to its order numbers joined with ", "; dictParent maps a header
            ' autoid to the autoids of its linked positions.
            Dim dict As New Dictionary(Of Integer, String)

            Dim dictParent As New Generic.Dictionary(Of Integer, Generic.List(Of Integer))
            For Each r As DataRow In dtAun.Rows
                If Not dict.ContainsKey(r("autoid")) Then dict.Add(r("autoid"), "")
                ' Each number is appended with a trailing ", " that is removed after the loop;
                ' e.g. links A1 and B2 on row 7 give "A1, B2, ".
                dict(r("autoid")) += r("Auftragsnummer").ToString & ", "
                If Not IsDBNull(r("parentid")) Then
                    If Not dictParent.ContainsKey(r("parentid")) Then
                        dictParent.Add(r("parentid"), New Generic.List(Of Integer))
                    End If
                    dictParent(r("parentid")).Add(r("autoid"))
                End If


            Next

            ' Iterating over a copy of the keys allows the values to be reassigned inside the
            ' loop.
            For Each key As Integer In dict.Keys.ToArray
                ' TrimEnd removes every trailing comma and space, turning "A1, B2, " into "A1,
                ' B2".
                dict(key) = dict(key).TrimEnd(", ".ToCharArray)
            Next

            For Each row As DataRow In dtTemp.Rows
                ' A header first gets its own numbers, then the numbers of each linked position
                ' are appended after ", ".
                If dict.ContainsKey(row("autoid")) Then row("auftragsnrtxt") = dict(row("autoid"))
                If dictParent.ContainsKey(row("autoid")) Then
                    For Each key As Integer In dictParent(row("autoid"))
                        ' A header without own links starts from DBNull, whose ToString is empty,
                        ' so the text begins with ", "; e.g. positions with A1 and B2 give ", A1,
                        ' B2".
                        If dict.ContainsKey(key) Then row("auftragsnrtxt") = row("auftragsnrtxt").ToString & ", " & dict(key)
                    Next
                End If


                ' TrimStart removes that leading separator, giving "A1, B2"; rows with no links at
                ' all stay DBNull.
                If Not IsDBNull(row("auftragsnrtxt")) Then row("auftragsnrtxt") = row("auftragsnrtxt").ToString.TrimStart(", ".ToCharArray)
                ' Both name columns get the inactive marker for deleted companies; Geloescht is
                ' NULL when no company matched.
                If Not IsDBNull(row("geloescht")) AndAlso row("Geloescht") = 1 Then


                    row("Firmenname") = row("firmenname").ToString & " (inaktiv) "
                    row("FirmennameAnzeige") = row("FirmennameAnzeige").ToString & " (inaktiv) "
                End If
            Next
            Return dtTemp.DefaultView

        Catch ex As Exception
            LogHandler.ShowError(GetType(DBLayer), "Fehler beim Auslesen der Rechnungen", ex)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the positions of one invoice, IsPos 1 with ParentID equal to the id, with Satzart
    ''' details and the linked order. auftragid is the value InsertUpdateRechnungPos writes as
    ''' PosID. A position with several links appears once per link. On error the message is shown,
    ''' and since that path has no Return, the function returns Nothing.
    ''' </summary>
    Public Shared Function GetPositionenByRechnungsID(ByVal ds As ISHDataSource, ByVal AutoIDRechnung As Integer) As DataTable
        Try
            Dim sqlstring As String

            ' AuftragName joins number and short title with "-"; with + it is NULL when either
            ' part is NULL, as for positions without a linked order.
            sqlstring = "select rech.*,satz.SatzartText, satz.Buchungsart, a.auftragsnummer, a.kurztitel as auftragkurztitel, a.id as auftragid, a.auftragsnummer + '-' + a.kurztitel as AuftragName  from t_rv_rechnungen rech" & vbNewLine
            sqlstring += "left join t_rv_satzarten satz on satz.SatzartID=rech.SatzartID" & vbNewLine
            sqlstring += "left join ATV_Pos_Rechnung atvre on rech.AutoID = atvre.RechnungsID" & vbNewLine
            sqlstring += "left join ATV_Auftrag a on atvre.PosID = a.ID" & vbNewLine
            sqlstring += "where rech.ispos = 1 and rech.parentid=" & AutoIDRechnung & vbNewLine

            Return ds.RunQuery(sqlstring)

        Catch ex As Exception
            LogHandler.ShowError(GetType(DBLayer), "Fehler beim Auslesen der Positionen zu einer Rechnung " & vbNewLine & ex.Message, ex)

        End Try

    End Function
    ''' <summary>
    ''' Returns cost centers with the display text "name (id)"; errors are logged and return
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetAlleKostenstellen(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "select ID,  name  + ' (' + id + ')' as KostenstelleLang from t_kosten"
            Return ds.RunQuery(sqlstring)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Kostenstellen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Types are sorted by name in descending order; errors return Nothing after logging.
    ''' </summary>
    Public Shared Function GetAlleRechnungstypen(ByVal ds As ISHDataSource) As DataView
        Try
            Dim sqlstring As String
            sqlstring = "select * from t_rv_rechnungstypen order by rechnungstyp desc"
            Return ds.RunQuery(sqlstring).DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Rechnungstypen", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' SatzartDisplay shows "id / text / Buchungsart" in one column; rows are sorted by id.
    ''' </summary>
    Public Shared Function GetAlleSatzarten(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "select *,SatzartID + ' / ' + Satzarttext + ' / ' + Buchungsart as SatzartDisplay from t_rv_satzarten order by satzartid"
            Return ds.RunQuery(sqlstring)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Satzarten", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first matching Satzart as a DataRowView, or Nothing when none exists or the
    ''' query fails.
    ''' </summary>
    Public Shared Function GetSatzartenByID(ByVal ds As ISHDataSource, ByVal SatzartID As String) As DataRowView
        Try
            Dim sqlstring As String
            sqlstring = "select * from t_rv_satzarten where satzartID='" & Replace(SatzartID, "'", "''") & "'"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            If dtTemp.Rows.Count = 0 Then
                Return Nothing
            Else
                Return (dtTemp.DefaultView(0))
            End If


        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Satzarten", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With a project number the Bereiche of that project are returned sorted by symbol; with an
    ''' empty one every row is returned without an order by. SymbolMitBeschreibung reads "symbol /
    ''' description".
    ''' </summary>
    Public Shared Function GetAlleBereiche(ByVal ds As ISHDataSource, ByVal projektnr As String) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "select *,symbol + ' / ' + beschreibung as SymbolMitBeschreibung from T_BAUP_PROJEKTSTAMMDATEN" & vbNewLine
            If projektnr <> String.Empty Then sqlstring += " where projektnr='" & Replace(projektnr, "'", "''") & "' order by symbol"
            Return ds.RunQuery(sqlstring)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Bereiche/Symbole", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one Bereich by symbol and project number and returns the first match or Nothing.
    ''' </summary>
    Public Shared Function GetBereichsBeschreibungByID(ByVal ds As ISHDataSource, ByVal Symbol As String, ByVal Projektnr As String) As DataRow
        Try
            Dim sqlstring As String
            sqlstring = "select * from T_BAUP_PROJEKTSTAMMDATEN where symbol='" & Replace(Symbol, "'", "''") & "' and projektnr='" & Replace(Projektnr, "'", "''") & "'"
            Return ds.GetFirstRow(sqlstring)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Bereiche/Symbole", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Extra-info rows of one invoice in Sort order; the numeric id is appended directly to the
    ''' query.
    ''' </summary>
    Public Shared Function GetRechnungZusatzinfo(ByVal ds As ISHDataSource, ByVal rechnungsID As Integer) As DataTable

        Try
            Dim sqlstring As String
            sqlstring = "select * from T_RV_ZUSATZINFO where RechnungsID = " & rechnungsID & vbNewLine
            sqlstring += "order by Sort"
            Return ds.RunQuery(sqlstring)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Zusatzinformationen", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Default extra-info rows of one invoice type in Sort order;
    ''' InsertUpdateRechnungZusatzInfoDefault writes this table.
    ''' </summary>
    Public Shared Function GetRechnungZusatzinfoDefault(ByVal ds As ISHDataSource, ByVal rechnungsTypeId As Integer) As DataTable

        Try
            Dim sqlstring As String
            sqlstring = "select * from T_RV_ZUSATINFO_DEFAULT where RechnungstypId = " & rechnungsTypeId & vbNewLine
            sqlstring += "order by Sort"
            Return ds.RunQuery(sqlstring)
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Zusatzinformationen Standardwerte", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deletes one Satzart by its AutoID, not by SatzartID; errors are logged and return False.
    ''' </summary>
    Public Shared Function DeleteSatzartByAutoID(ByVal ds As ISHDataSource, ByVal SatzartAutoid As Integer) As Boolean
        Try
            Dim sqlstring As String
            sqlstring = "delete from t_rv_satzarten where autoid=" & SatzartAutoid
            ds.ExcecuteNonQuery(sqlstring)
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Löschen einer Satzart", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Updates only the text and SatzartID of the row with the same Autoid; ToString turns DBNull
    ''' into an empty string, so an empty field is stored as empty text.
    ''' </summary>
    Public Shared Function UpdateSatzart(ByVal ds As ISHDataSource, ByVal dr As DataRow) As Boolean
        Try
            Dim updateHandler As New ISH.BLL.InsertUpateManager(ds, "T_RV_SATZARTEN")

            updateHandler.AddDataParameter("Satzarttext", dr("satzarttext").ToString)
            updateHandler.AddDataParameter("Satzartid", dr("Satzartid").ToString)

            updateHandler.AddWhereParameter("Autoid", dr("Autoid"))
            updateHandler.PerformUpdate()
            Return True
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Update einer Satzart", ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns distinct trimmed Dienststellen with the display text "code (name)", sorted by name
    ''' and skipping blank or NULL codes. There is no Try, so a failing query throws to the caller.
    ''' </summary>
    Public Shared Function GetDienststellen(ByVal ds As ISHDataSource) As DataTable
        Return ds.RunQuery("Select distinct   RTRIM(DSTNRZK) as DSTNRZK, RTRIM(DSTNRZK) + ' (' + RTRIM(ORGBEZ) + ')' as bez,rtrim(ORGBEZ) as ORGBEZ " & _
                           "from T_FMS_PERSON where ltrim(DSTNRZK)<>'' " & _
                           "  order by orgbez")
    End Function

    ''' <summary>
    ''' Distinct header years with "Alle" as first row; GetRechnungenByFilter takes that text as no
    ''' year filter.
    ''' </summary>
    Public Shared Function GetVorbuchnrJahrFilter(ByVal ds As ISHDataSource) As DataView
        Try
            Dim sqlstring As String
            sqlstring = "Select distinct vorbuchnrjahr as VorbuchNrJahr from t_rv_rechnungen where ispos is null order by vorbuchnrjahr"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("VorbuchNrJahr") = "Alle"
            ' InsertAt keeps the added row first regardless of the query's order.
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Setzen der VorbuchnrJahrFilter", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "Alle" heads the type names; GetRechnungenByFilter skips its RechnungstypString filter for
    ''' it.
    ''' </summary>
    Public Shared Function GetRechnungstypen(ByVal ds As ISHDataSource) As DataView
        Try
            Dim sqlstring As String
            sqlstring = "Select Rechnungstyp from t_rv_rechnungstypen order by rechnungstyp"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("Rechnungstyp") = "Alle"
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Rechnungstypen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' "Alle" heads the internal companies; GetRechnungenByFilter skips its FirmaIntern filter for
    ''' it.
    ''' </summary>
    Public Shared Function GetInterneFirmen(ByVal ds As ISHDataSource) As DataView
        Try
            Dim sqlstring As String
            sqlstring = "Select FirmaIntern from t_rv_firma_intern order by firmaintern "
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("FirmaIntern") = "Alle"
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der internen Firmen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Distinct companies that appear on at least one invoice, sorted by name. The Where on Firma
    ''' drops invoices without a matching company, so only matches remain from the left join. A
    ''' leading "Alle" entry is added through InsertLeerzeileToDatatable.
    ''' </summary>
    Public Shared Function GetFirmenNamen(ByVal ds As ISHDataSource) As DataView
        Try
            Dim sqlstring As String
            sqlstring = "Select distinct Firma.Firma as FirmaText,firma.autoid as FirmenID From  T_RV_RECHNUNGEN  rechn" & vbNewLine
            sqlstring += "Left join T_FIRMENVERWALTUNG Firma" & vbNewLine
            sqlstring += "On Firma.autoID = rechn.FirmenID" & vbNewLine
            sqlstring += "Where Firma is not null" & vbNewLine
            sqlstring += "order by firma.firma" & vbNewLine

            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Call ISH.BLL.FMCommon.InsertLeerzeileToDatatable(dtTemp, "FirmenID", "FirmaText", "Alle")
            Return dtTemp.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der internen Firmen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Display text "id / text" sorted by text, headed by "Alle" with SatzartID 0, the value
    ''' GetRechnungenByFilter reads as no Satzart filter.
    ''' </summary>
    Public Shared Function GetSatzarten(ByVal ds As ISHDataSource) As DataView
        Try
            Dim sqlstring As String
            sqlstring = "Select SatzartID + ' / ' + SatzartText as SatzartText,SatzartID from t_rv_satzarten order by satzarttext"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("SatzartText") = "Alle"
            dr("SatzartID") = 0
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp.DefaultView
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Satzarten", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' All internal companies, headed by "Bitte wählen" with Autoid -1.
    ''' </summary>
    Public Shared Function GetAlleFirmenIntern(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "select * from t_rv_firma_intern order by  firmaintern"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("FirmaIntern") = "Bitte wählen"
            dr("Autoid") = -1
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der internen Firmen", ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Distinct header years headed by "Bitte wählen", the text GetAlleRechnungen ignores as a year
    ''' bound.
    ''' </summary>
    Public Shared Function GetAlleVorbuchnrJahr(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "select distinct VorbuchNrJahr from T_RV_RECHNUNGEN where ispos is null order by VorbuchNrJahr"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("VorbuchNrJahr") = "Bitte wählen"
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Vorbuchnummernjahr", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Cost types with autoid also exposed as KostenartID, headed by "Keine" with AutoID 0; only
    ''' AutoID is set on that first row, so its KostenartID stays DBNull.
    ''' </summary>
    Public Shared Function GetKostenarten(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "Select *,autoid as KostenartID from t_rv_kostenarten order by kostenart"
            Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
            Dim dr As DataRow
            dr = dtTemp.NewRow
            dr("kostenart") = "Keine"
            dr("AutoID") = 0
            dtTemp.Rows.InsertAt(dr, 0)
            Return dtTemp
        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Kostenart", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Subaccounts with the text "name - number" and autoid aliased as SubkontoAutoid, sorted by
    ''' name.
    ''' </summary>
    Public Shared Function GetSubkonto(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = "select *, subkonto + ' - ' + subkontonr as SubkontoBeschreibung,autoid as SubkontoAutoid from T_RV_SUBKONTO order by SUBKONTO"
            Return ds.RunQuery(sqlstring)

        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Bereiche", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every order with its parent's number and short title; orders without a parent get
    ''' NULL parent columns through the left join.
    ''' </summary>
    Public Shared Function GetAuftraege(ByVal ds As ISHDataSource) As DataTable
        Try
            Dim sqlstring As String
            sqlstring = ""
            sqlstring += "select parent.Kurztitel,parent.Auftragsnummer,pos.auftragsnummer as Positionsauftragsnummer,pos.kurztitel as Positionskurztitel,pos.id as PositionsID,parent.NummerIntern from atv_auftrag pos" & vbNewLine
            sqlstring += "left join atv_auftrag parent on pos.parentid = parent.id" & vbNewLine
            Return ds.RunQuery(sqlstring)

        Catch ex As Exception
            LogHandler.LogError(GetType(DBLayer), "Fehler beim Auslesen der Positionen", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds "order number - order title - position title" for the order positions linked to one
    ''' invoice. There is no declared type, so it returns Object, and no Try, so query errors reach
    ''' the caller. Several links are appended one after another without a separator.
    ''' </summary>
    Public Shared Function GetAuftragNummerTextFromRechnungId(ByVal ds As ISHDataSource, ByVal rechnungId As Integer)
        Dim sqlstring As String
        sqlstring = "select atv.Kurztitel as ATVKurz,atvpos.Kurztitel as POSKurz,atv.auftragsnummer as ATVAuftragsnr from ATV_Pos_Rechnung atvr" & vbNewLine
        sqlstring += "left join atv_auftrag atvPos on atvr.PosID = atvpos.ID" & vbNewLine
        sqlstring += "left join atv_auftrag atv on atv.id = atvpos.ParentID" & vbNewLine
        sqlstring += "where atvr.rechnungsid=" & rechnungId.ToString & vbNewLine
        Dim dtTemp As DataTable = ds.RunQuery(sqlstring)
        Dim auftragsnrtext As String = ""

        For Each row As DataRow In dtTemp.Rows
            auftragsnrtext &= row("ATVAuftragsnr") & " - " & row("ATVKurz") & " - " & row("poskurz")
        Next
        Return auftragsnrtext
    End Function

    ''' <summary>
    ''' Deletes every order link of the invoice; errors are shown and return False.
    ''' </summary>
    Public Shared Function DelAuftragRechnungsZuweisung(ByVal ds As ISHDataSource, ByVal rechnungId As Integer) As Boolean
        Try
            Dim sqlstring As String
            sqlstring = "delete from atv_pos_rechnung where rechnungsid=" & rechnungId
            ds.ExcecuteNonQuery(sqlstring)
            Return True
        Catch ex As Exception
            LogHandler.ShowError(GetType(DBLayer), "Fehler beim Löschen der Auftrag/Rechnungszuweisung " & vbNewLine & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' value is stored as text, and Nothing as NULL. GetRechnungenByFilter derives its Quittiert
    ''' column as 0 for null or '' and 1 for anything else.
    ''' </summary>
    Public Shared Sub SetISQuittiert(ByVal ds As ISHDataSource, ByVal autoid As String, ByVal value As String)

        ' autoid may hold several ids separated by commas, e.g. "12, 15" becomes "12,15". Each
        ' header and every position whose ParentID is in the list are updated, so positions follow
        ' their invoice. The change date comes from the database clock here, not from the client's
        ' Now as in the save methods. There is no Try, so a non-numeric id or a failing query
        ' throws to the caller.
        Dim sqlstring As String
        Dim idList As String = ToIdList(autoid)
        sqlstring = "Update T_RV_RECHNUNGEN" & vbNewLine
        sqlstring += "set IsQuittiert = " & If(value Is Nothing, "NULL", "'" & Replace(value, "'", "''") & "'") & vbNewLine
        sqlstring += ", CHDAT = GETDATE()"
        sqlstring += ", CHUID = " & ISHPlugIn.LROOESecurityProvider.CurrentUser.ID & vbNewLine
        sqlstring += "where AutoID in (" & idList & ") or ParentID in (" & idList & ")"
        ds.ExcecuteNonQuery(sqlstring)
    End Sub

    ''' <summary>
    ''' Normalises a comma-separated id list for SQL IN clauses. Blank parts are skipped, and each
    ''' other part is parsed as a Long with the invariant culture and written back, e.g. " 7, ,42"
    ''' gives "7,42". A part that is not an integer throws FormatException, and one outside the Long
    ''' range throws OverflowException. An empty input gives an empty string.
    ''' </summary>
    Private Shared Function ToIdList(ByVal ids As String) As String
        Dim parts As New Generic.List(Of String)
        For Each part As String In ids.Split(","c)
            If part.Trim <> String.Empty Then
                parts.Add(Long.Parse(part.Trim, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parts)
    End Function

End Class
