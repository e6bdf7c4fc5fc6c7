' Runs DBLayer's queries and saves against a fresh database from Db.Fresh, with rows laid in
' through Db.Rechnung and Db.Insert, and checks the AutoIDs or display columns that come back. The
' invoice list is driven through GetRechnungenByFilter, mostly via the Filter helper. Its defaults
' leave every criterion open, so each call sets only the criterion it checks. Further tests cover
' the filter lists with their leading placeholder row and the report query. They also cover saving
' positions, order assignments, extra info rows and their per-type defaults, Satzarten and the
' Quittiert flag. Two tests pass Db.OhneDatenbank to see a failing save return False.
Imports ISH.XMLStructure

Public Class DBLayerTests

    ''' <summary>
    ''' The defaults leave each criterion open. Jahr "Alle", satzart 0 and firmenID -1 match the
    ''' leading rows of the filter lists, and alle True keeps typ from counting, as the first
    ''' assertions below show. The AutoIDs come back through Db.Ids in the order the assertions
    ''' expect, which is insertion order.
    ''' </summary>
    Private Shared Function Filter(ds As ISHDataSource, Optional jahr As String = "Alle", Optional typ As EnumRechnungstyp = EnumRechnungstyp.Baurechnung,
                                   Optional offen As Boolean = False, Optional geschlossen As Boolean = False, Optional alle As Boolean = True,
                                   Optional liegid As String = "", Optional typText As String = "", Optional satzart As Integer = 0,
                                   Optional firmaIntern As String = "", Optional sofort As String = "", Optional firmenID As Integer = -1,
                                   Optional quittiert As Integer = -1, Optional vorbuchNr As String = "") As List(Of Integer)
        Return Db.Ids(DBLayer.GetRechnungenByFilter(ds, jahr, typ, offen, geschlossen, alle, liegid, typText, satzart, firmaIntern, sofort, firmenID, quittiert, vorbuchNr))
    End Function

    ''' <summary>The whole list, as it opens with "Alle".</summary>
    Private Shared Function Liste(ds As ISHDataSource) As DataView
        Return DBLayer.GetRechnungenByFilter(ds, "Alle", EnumRechnungstyp.Baurechnung, False, False, True, "", "", 0, "", "", -1, -1, "")
    End Function

    ''' <summary>
    ''' Single throws when the AutoID is absent or repeated, so a head missing from the view fails
    ''' the test here.
    ''' </summary>
    Private Shared Function Row(view As DataView, autoId As Integer) As DataRowView
        Return view.Cast(Of DataRowView).Single(Function(r) CInt(r("AutoID")) = autoId)
    End Function

    <Fact>
    Public Sub RechnungslisteNachStatusUndTyp()
        Dim ds = Db.Fresh()
        ' Offen has no DatumReAusgang, and geschlossen has one plus a non-empty Abteilung. Halb
        ' has the date but an empty Abteilung, and the assertions below show that it falls in
        ' neither the open nor the closed list.
        Dim offen = Db.Rechnung(ds, "Rechnungstyp", 1)
        Dim geschlossen = Db.Rechnung(ds, "Rechnungstyp", 2, "DatumReAusgang", Now, "Abteilung", "ABT")
        Dim halb = Db.Rechnung(ds, "Rechnungstyp", 1, "DatumReAusgang", Now, "Abteilung", "")

        Assert.Equal({offen, geschlossen, halb}, Filter(ds))
        ' With alle False the type counts: Baurechnung gives the Rechnungstyp 1 rows and Rechnung
        ' the Rechnungstyp 2 row. With the default alle True, as in the line above, all three come
        ' back although typ is Baurechnung.
        Assert.Equal({offen, halb}, Filter(ds, typ:=EnumRechnungstyp.Baurechnung, alle:=False))
        Assert.Equal({geschlossen}, Filter(ds, typ:=EnumRechnungstyp.Rechnung, alle:=False))
        Assert.Equal({offen}, Filter(ds, offen:=True))
        Assert.Equal({geschlossen}, Filter(ds, geschlossen:=True))
        ' TypText filters by the type's text, and its "Alle" leaves the type open; it is the same
        ' word the type list puts first.
        Assert.Equal({geschlossen}, Filter(ds, typText:="Rechnung"))
        Assert.Equal({offen, geschlossen, halb}, Filter(ds, typText:="Alle"))
    End Sub

    <Fact>
    Public Sub RechnungslisteNachJahrLiegenschaftUndVorbuchnr()
        Dim ds = Db.Fresh()
        Db.Insert(ds, "T_LIEGENSCHAFT", "LIEGID", "100001", "Wirtschaftskoerper", "Amtshaus")
        ' Only a carries a LiegID, "100001-001", and it links to the T_LIEGENSCHAFT row "100001"
        ' inserted above.
        Dim a = Db.Rechnung(ds, "VorbuchNrJahr", "2024", "Vorbuchnr", "240001", "LiegID", "100001-001")
        Dim b = Db.Rechnung(ds, "VorbuchNrJahr", "2025", "Vorbuchnr", "250001")

        Assert.Equal({a}, Filter(ds, jahr:="2024"))
        Assert.Equal({a, b}, Filter(ds, jahr:="Alle"))
        ' "-1" leaves the year open just as "Alle" does.
        Assert.Equal({a, b}, Filter(ds, jahr:="-1"))
        Assert.Equal({a}, Filter(ds, liegid:="100001"))
        ' Part of the number is enough: "2400" finds 240001 and "25" finds 250001.
        Assert.Equal({a}, Filter(ds, vorbuchNr:="2400"))
        Assert.Equal({b}, Filter(ds, vorbuchNr:="25"))
        Dim view = Liste(ds)
        ' The column joins the T_LIEGENSCHAFT row's Wirtschaftskoerper with its LIEGID in
        ' parentheses.
        Assert.Equal("Amtshaus (100001)", Row(view, a)("Liegenschaft"))
    End Sub

    <Fact>
    Public Sub RechnungslisteNachSatzartAuchDerPositionen()
        Dim ds = Db.Fresh()
        Dim eigene = Db.Rechnung(ds, "SatzartID", "10")
        Dim perPosition = Db.Rechnung(ds, "SatzartID", "20")
        ' This is a position (IsPos 1) of perPosition with Satzart 10. Positions do not appear in
        ' any of the lists below, but their Satzart selects their head.
        Db.Rechnung(ds, "IsPos", 1, "ParentID", perPosition, "SatzartID", "10")
        Dim andere = Db.Rechnung(ds, "SatzartID", "20")

        ' Satzart 10 gives eigene by its own value and perPosition through its position. Satzart
        ' 20 gives the two heads whose own value is 20, and 0 leaves Satzart open.
        Assert.Equal({eigene, perPosition}, Filter(ds, satzart:=10))
        Assert.Equal({perPosition, andere}, Filter(ds, satzart:=20))
        Assert.Equal({eigene, perPosition, andere}, Filter(ds))
    End Sub

    <Fact>
    Public Sub RechnungslisteNachFirmenSofortmassnahmeUndQuittierung()
        Dim ds = Db.Fresh()
        ' A and b refer to these rows by FirmenID 1 and 2 in insertion order, as the display names
        ' checked below confirm; Alt AG is marked Geloescht.
        Db.Insert(ds, "T_FIRMENVERWALTUNG", "Firma", "Bau GmbH", "Geloescht", 0)
        Db.Insert(ds, "T_FIRMENVERWALTUNG", "Firma", "Alt AG", "Geloescht", 1)
        Dim a = Db.Rechnung(ds, "FirmenID", 1, "FirmaIntern", "Intern A", "IsQuittiert", True)
        Dim b = Db.Rechnung(ds, "FirmenID", 2, "Sofortmassnahmen", "Vertrag", "IsQuittiert", False)
        ' C names its company only as free text in Firmenname, and it has no FirmenID and no
        ' IsQuittiert.
        Dim c = Db.Rechnung(ds, "Firmenname", "Manuell KG")

        Assert.Equal({a}, Filter(ds, firmenID:=1))
        Assert.Equal({a}, Filter(ds, firmaIntern:="Intern A"))
        ' "Alle" for FirmaIntern leaves it open, so c, which has no FirmaIntern, is listed too.
        Assert.Equal({a, b, c}, Filter(ds, firmaIntern:="Alle"))
        Assert.Equal({b}, Filter(ds, sofort:="Vertrag"))
        Assert.Equal({a}, Filter(ds, quittiert:=1))
        ' 2 takes both IsQuittiert False (b) and never set (c), while 1 takes only True.
        Assert.Equal({b, c}, Filter(ds, quittiert:=2))

        Dim view = Liste(ds)
        Assert.Equal("Bau GmbH", Row(view, a)("FirmennameAnzeige"))
        ' A company marked Geloescht shows with " (inaktiv) " appended, trailing space included;
        ' c's free-text Firmenname shows as it is.
        Assert.Equal("Alt AG (inaktiv) ", Row(view, b)("FirmennameAnzeige"))
        Assert.Equal("Manuell KG", Row(view, c)("FirmennameAnzeige"))
        Assert.Equal(1, CInt(Row(view, a)("Quittiert")))
        ' A never-set IsQuittiert reads as 0 in the Quittiert column.
        Assert.Equal(0, CInt(Row(view, c)("Quittiert")))
    End Sub

    <Fact>
    Public Sub RechnungslisteZeigtAuftragsnummernDerRechnungUndIhrerPositionen()
        Dim ds = Db.Fresh()
        Db.Insert(ds, "ATV_AUFTRAG", "Auftragsnummer", "A1")
        Db.Insert(ds, "ATV_AUFTRAG", "Auftragsnummer", "B2")
        Dim a = Db.Rechnung(ds)
        Dim posA = Db.Rechnung(ds, "IsPos", 1, "ParentID", a)
        Dim b = Db.Rechnung(ds)
        Dim posB = Db.Rechnung(ds, "IsPos", 1, "ParentID", b)
        Dim c = Db.Rechnung(ds)
        ' PosID 1 and 2 pick A1 and B2 in insertion order. A gets A1, and the positions of a and b
        ' get B2.
        Db.Insert(ds, "ATV_POS_RECHNUNG", "PosID", 1, "RechnungsID", a)
        Db.Insert(ds, "ATV_POS_RECHNUNG", "PosID", 2, "RechnungsID", posA)
        Db.Insert(ds, "ATV_POS_RECHNUNG", "PosID", 2, "RechnungsID", posB)

        Dim view = Liste(ds)
        ' A shows its own A1 and its position's B2, joined with ", ". B has B2 only through posB,
        ' and c has no link at all and gives DBNull, not an empty string.
        Assert.Equal("A1, B2", Row(view, a)("auftragsnrtxt"))
        Assert.Equal("B2", Row(view, b)("auftragsnrtxt"))
        Assert.True(IsDBNull(Row(view, c)("auftragsnrtxt")))
    End Sub

    <Fact>
    Public Sub FilterlistenBeginnenMitIhrerLeerzeile()
        Dim ds = Db.Fresh()
        Db.Insert(ds, "T_FIRMENVERWALTUNG", "Firma", "Bau GmbH")
        Db.Insert(ds, "T_FIRMENVERWALTUNG", "Firma", "Ohne Rechnung")
        Db.Insert(ds, "T_RV_SATZARTEN", "SatzartID", "10", "SatzartText", "Miete", "Buchungsart", "+")
        Db.Insert(ds, "T_RV_FIRMA_INTERN", "FirmaIntern", "Intern A")
        Db.Insert(ds, "T_RV_KOSTENARTEN", "Kostenart", "Wartung")
        ' There are two heads, with years 2025 and 2024 and FirmenID 1, and a position with 2030
        ' that the year lists leave out.
        Db.Rechnung(ds, "VorbuchNrJahr", "2025", "FirmenID", 1)
        Db.Rechnung(ds, "VorbuchNrJahr", "2024", "FirmenID", 1)
        Db.Rechnung(ds, "VorbuchNrJahr", "2030", "IsPos", 1)

        ' Years come sorted, and each list is led by its own placeholder: "Alle" in the filter
        ' list and "Bitte wählen" in GetAlleVorbuchnrJahr.
        Assert.Equal({"Alle", "2024", "2025"}, DBLayer.GetVorbuchnrJahrFilter(ds).Cast(Of DataRowView).Select(Function(r) r("VorbuchNrJahr").ToString))
        Assert.Equal({"Bitte wählen", "2024", "2025"}, DBLayer.GetAlleVorbuchnrJahr(ds).Rows.Cast(Of DataRow).Select(Function(r) r("VorbuchNrJahr").ToString))
        Assert.Equal({"Alle", "Baurechnung", "Rechnung"}, DBLayer.GetRechnungstypen(ds).Cast(Of DataRowView).Select(Function(r) r("Rechnungstyp").ToString))

        Dim satzarten = DBLayer.GetSatzarten(ds)
        ' Each Satzart shows as ID and text joined by " / ". The leading "Alle" row carries
        ' SatzartID "0", which is the value the Filter helper passes for no restriction.
        Assert.Equal({"Alle", "10 / Miete"}, satzarten.Cast(Of DataRowView).Select(Function(r) r("SatzartText").ToString))
        Assert.Equal("0", satzarten(0)("SatzartID").ToString)

        Dim firmen = DBLayer.GetFirmenNamen(ds)
        ' "Ohne Rechnung" is missing because no invoice uses it, and the "Alle" row has FirmenID
        ' -1, the Filter helper's open value.
        Assert.Equal({"Alle", "Bau GmbH"}, firmen.Cast(Of DataRowView).Select(Function(r) r("FirmaText").ToString))
        Assert.Equal(-1, CInt(firmen(0)("FirmenID")))

        ' GetAlleFirmenIntern leads with "Bitte wählen" under AutoID -1, and GetInterneFirmen
        ' leads with "Alle".
        Dim intern = DBLayer.GetAlleFirmenIntern(ds)
        Assert.Equal({"Bitte wählen", "Intern A"}, intern.Rows.Cast(Of DataRow).Select(Function(r) r("FirmaIntern").ToString))
        Assert.Equal(-1, CInt(intern.Rows(0)("AutoID")))
        Assert.Equal({"Alle", "Intern A"}, DBLayer.GetInterneFirmen(ds).Cast(Of DataRowView).Select(Function(r) r("FirmaIntern").ToString))

        Dim kostenarten = DBLayer.GetKostenarten(ds)
        ' "Keine" comes first with AutoID 0 and KostenartID DBNull, and Wartung follows with
        ' KostenartID 1.
        Assert.Equal({"Keine", "Wartung"}, kostenarten.Rows.Cast(Of DataRow).Select(Function(r) r("Kostenart").ToString))
        Assert.Equal(0, CInt(kostenarten.Rows(0)("AutoID")))
        Assert.True(IsDBNull(kostenarten.Rows(0)("KostenartID")))
        Assert.Equal(1, CInt(kostenarten.Rows(1)("KostenartID")))
    End Sub

    <Fact>
    Public Sub ReportabfrageNachIdsUndJahren()
        Dim ds = Db.Fresh()
        ' Only a gets a Rechnungsdatum. B's position, added below, is left out of
        ' GetAlleRechnungen just as it is left out of the list.
        Dim a = Db.Rechnung(ds, "VorbuchNrJahr", "2023", "Rechnungsdatum", New Date(2023, 3, 9))
        Dim b = Db.Rechnung(ds, "VorbuchNrJahr", "2024")
        Dim c = Db.Rechnung(ds, "VorbuchNrJahr", "2025")
        Db.Rechnung(ds, "VorbuchNrJahr", "2024", "IsPos", 1, "ParentID", b)
        ' B's two T_DOC_EXT rows with CategoryID 2060 still give a single "Ja", and a's row with
        ' CategoryID 1 gives "Nein".
        Db.Insert(ds, "T_DOC_EXT", "RKV_ID", b.ToString, "CategoryID", 2060, "WID", 10)
        Db.Insert(ds, "T_DOC_EXT", "RKV_ID", b.ToString, "CategoryID", 2060, "WID", 10)
        Db.Insert(ds, "T_DOC_EXT", "RKV_ID", a.ToString, "CategoryID", 1, "WID", 10)

        Dim alle = DBLayer.GetAlleRechnungen(ds, "", "", "")
        Assert.Equal({a, b, c}, Db.Ids(alle))
        Assert.Equal("Ja", Row(alle, b)("cntRechnung"))
        Assert.Equal("Nein", Row(alle, a)("cntRechnung"))
        ' The date comes back as text in day.month.year form.
        Assert.Equal("09.03.2023", Row(alle, a)("Rechnungsdatum"))

        ' The first argument takes a comma-separated list of AutoIDs, and an empty string means
        ' all of them.
        Assert.Equal({a, c}, Db.Ids(DBLayer.GetAlleRechnungen(ds, a & "," & c, "", "")))
        ' The two years bound VorbuchNrJahr from below and from above, and "Bitte wählen" leaves
        ' that side open. From 2024 keeps b (2024) and c (2025), and up to 2024 keeps a (2023) and
        ' b. With ids a,b and 2024 to 2025 only b is left, because a's 2023 is below the lower
        ' bound.
        Assert.Equal({b, c}, Db.Ids(DBLayer.GetAlleRechnungen(ds, "", "2024", "Bitte wählen")))
        Assert.Equal({a, b}, Db.Ids(DBLayer.GetAlleRechnungen(ds, "", "Bitte wählen", "2024")))
        Assert.Equal({b}, Db.Ids(DBLayer.GetAlleRechnungen(ds, a & "," & b, "2024", "2025")))
    End Sub

    ''' <summary>The head row as the editors hand it on: a DataRowView with AutoID.</summary>
    Private Shared Function KopfZeile(autoId As Integer) As DataRowView
        ' Only AutoID is set, and the saves below succeed with this one column.
        Dim t As New DataTable
        t.Columns.Add("AutoID", GetType(Integer))
        t.Rows.Add(autoId)
        Return t.DefaultView(0)
    End Function

    <Fact>
    Public Sub PositionenNeuGeaendertUndKopiert()
        Dim ds = Db.Fresh()
        Dim kopf1 = Db.Rechnung(ds)
        Dim kopf2 = Db.Rechnung(ds)
        ' The table for kopf1 starts empty with the position columns. The new row saved with False
        ' is inserted under kopf1, and the reload shows that the save set IsPos to 1.
        Dim pos = DBLayer.GetPositionenByRechnungsID(ds, kopf1)
        Dim neu = pos.NewRow
        neu("Rechnungstext") = "Fenster"
        neu("Nettobetrag") = 100.5
        neu("SatzartID") = "10"
        pos.Rows.Add(neu)
        Assert.True(DBLayer.InsertUpdateRechnungPosition(ds, pos, KopfZeile(kopf1), False))

        pos = DBLayer.GetPositionenByRechnungsID(ds, kopf1)
        Assert.Equal(1, pos.Rows.Count)
        Assert.Equal(100.5, CDbl(pos.Rows(0)("Nettobetrag")))
        Assert.Equal(1, CInt(pos.Rows(0)("IsPos")))
        pos.Rows(0)("Rechnungstext") = "Türen"
        ' Saving the reloaded row after a change updates it in place: there is still one row, now
        ' Türen.
        Assert.True(DBLayer.InsertUpdateRechnungPosition(ds, pos, KopfZeile(kopf1), False))
        Assert.Equal("Türen", DBLayer.GetPositionenByRechnungsID(ds, kopf1).Rows(0)("Rechnungstext"))

        pos = DBLayer.GetPositionenByRechnungsID(ds, kopf1)
        ' With True, the unchanged rows of kopf1 go in again under kopf2, and kopf1 keeps its one
        ' position, so the rows are copied, not moved.
        Assert.True(DBLayer.InsertUpdateRechnungPosition(ds, pos, KopfZeile(kopf2), True))
        Assert.Equal("Türen", DBLayer.GetPositionenByRechnungsID(ds, kopf2).Rows(0)("Rechnungstext"))
        Assert.Equal(1, DBLayer.GetPositionenByRechnungsID(ds, kopf1).Rows.Count)
    End Sub

    <Fact>
    Public Sub AuftragszuweisungDerPositionen()
        Dim ds = Db.Fresh()
        ' ATV_AUFTRAG rows 1 to 3 in insertion order: A-100 and its two children A-100.1 and
        ' A-100.2, whose ParentID is 1.
        Db.Insert(ds, "ATV_AUFTRAG", "Auftragsnummer", "A-100", "Kurztitel", "Haupt")
        Db.Insert(ds, "ATV_AUFTRAG", "ParentID", 1, "Auftragsnummer", "A-100.1", "Kurztitel", "Dach")
        Db.Insert(ds, "ATV_AUFTRAG", "ParentID", 1, "Auftragsnummer", "A-100.2", "Kurztitel", "Keller")
        Dim kopf = Db.Rechnung(ds)
        Dim posId = Db.Rechnung(ds, "IsPos", 1, "ParentID", kopf)
        Dim ohneAuftrag = Db.Rechnung(ds, "IsPos", 1, "ParentID", kopf)
        Dim pos = DBLayer.GetPositionenByRechnungsID(ds, kopf)
        For Each r As DataRow In pos.Rows
            ' Auftragid 2 points the position at A-100.1 "Dach", and ohneAuftrag gets no order.
            If CInt(r("AutoID")) = posId Then r("auftragid") = 2
        Next
        Assert.True(DBLayer.InsertUpdateRechnungPos(ds, pos, KopfZeile(kopf)))
        ' The text joins the parent's Auftragsnummer and Kurztitel and the order's own Kurztitel
        ' with " - ", and a position without an order gives an empty string.
        Assert.Equal("A-100 - Haupt - Dach", DBLayer.GetAuftragNummerTextFromRechnungId(ds, posId))
        Assert.Equal("", DBLayer.GetAuftragNummerTextFromRechnungId(ds, ohneAuftrag))

        pos = DBLayer.GetPositionenByRechnungsID(ds, kopf)
        For Each r As DataRow In pos.Rows
            If CInt(r("AutoID")) = posId Then r("auftragid") = 3
        Next
        ' After a second save with auftragid 3, the text follows the new order.
        DBLayer.InsertUpdateRechnungPos(ds, pos, KopfZeile(kopf))
        Assert.Equal("A-100 - Haupt - Keller", DBLayer.GetAuftragNummerTextFromRechnungId(ds, posId))
        ' AuftragName in the position list joins the order's own number and Kurztitel with "-" and
        ' no spaces.
        Assert.Equal("A-100.2-Keller", DBLayer.GetPositionenByRechnungsID(ds, kopf).Select("AutoID=" & posId)(0)("AuftragName"))

        ' A database error is shown with its message and reported as failed.
        Using a As New Antworten(System.Windows.Forms.DialogResult.OK)
            ' Inside the Antworten block built with DialogResult.OK, Single requires exactly one
            ' recorded text, and that text must contain rv_fehlt.
            Assert.False(DBLayer.InsertUpdateRechnungPos(Db.OhneDatenbank, pos, KopfZeile(kopf)))
            Assert.Contains("rv_fehlt", a.Texte.Single)
        End Using
    End Sub

    <Fact>
    Public Sub ZusatzinfosEinerRechnung()
        Dim ds = Db.Fresh()
        Dim kopf = Db.Rechnung(ds)
        Dim infos = DBLayer.GetRechnungZusatzinfo(ds, kopf)
        ' The first row is added empty and then filled through Rows(0), while the second is filled
        ' before it is added.
        infos.Rows.Add(infos.NewRow)
        infos.Rows(0)("Info") = "Abnahme"
        infos.Rows(0)("Sort") = 2
        Dim zweite = infos.NewRow
        zweite("Info") = "Prüfung"
        zweite("Sort") = 1
        zweite("Datum") = New Date(2025, 5, 1)
        infos.Rows.Add(zweite)
        Assert.True(DBLayer.InsertUpdateRechnungZusatzInfo(ds, infos, KopfZeile(kopf)))

        infos = DBLayer.GetRechnungZusatzinfo(ds, kopf)
        ' Rows come back ordered by Sort, not by insertion: Prüfung (Sort 1) comes before Abnahme
        ' (Sort 2), so Rows(1) below is Abnahme.
        Assert.Equal({"Prüfung", "Abnahme"}, infos.Rows.Cast(Of DataRow).Select(Function(r) r("Info").ToString))
        Assert.Equal(New Date(2025, 5, 1), infos.Rows(0)("Datum"))
        infos.Rows(1)("Wert") = "ok"
        Assert.True(DBLayer.InsertUpdateRechnungZusatzInfo(ds, infos, KopfZeile(kopf)))
        Assert.Equal("ok", DBLayer.GetRechnungZusatzinfo(ds, kopf).Rows(1)("Wert"))
        ' The AutoID after kopf is not a head made here, and it has no info rows.
        Assert.Equal(0, DBLayer.GetRechnungZusatzinfo(ds, kopf + 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub StandardZusatzinfosJeRechnungstyp()
        Dim ds = Db.Fresh()
        Dim defaults = DBLayer.GetRechnungZusatzinfoDefault(ds, EnumRechnungstyp.Baurechnung)
        For Each info In {"Abnahme", "Prüfung"}
            Dim r = defaults.NewRow
            r("Info") = info
            ' Sort takes the row count before each add, so Abnahme gets 0 and Prüfung gets 1.
            r("Sort") = defaults.Rows.Count
            defaults.Rows.Add(r)
        Next
        Assert.True(DBLayer.InsertUpdateRechnungZusatzInfoDefault(ds, defaults, EnumRechnungstyp.Baurechnung))
        ' Defaults are kept per Rechnungstyp, so saving Baurechnung leaves Rechnung with none.
        Assert.Equal(0, DBLayer.GetRechnungZusatzinfoDefault(ds, EnumRechnungstyp.Rechnung).Rows.Count)

        defaults = DBLayer.GetRechnungZusatzinfoDefault(ds, EnumRechnungstyp.Baurechnung)
        defaults.Rows(0)("Info") = "Endabnahme"
        defaults.Rows(1).Delete()
        ' The renamed row is updated and the row marked with Delete is removed, which leaves only
        ' Endabnahme.
        Assert.True(DBLayer.InsertUpdateRechnungZusatzInfoDefault(ds, defaults, EnumRechnungstyp.Baurechnung))
        Assert.Equal({"Endabnahme"}, DBLayer.GetRechnungZusatzinfoDefault(ds, EnumRechnungstyp.Baurechnung).Rows.Cast(Of DataRow).Select(Function(r) r("Info").ToString))
    End Sub

    <Fact>
    Public Sub SatzartenAnlegenAendernLoeschen()
        Dim ds = Db.Fresh()
        ' The insert SatzartEdit makes with its text boxes and the Buchungsart box.
        Dim IUM As New ISH.BLL.InsertUpateManager(ds, "T_RV_SATZARTEN")
        IUM.AddDataParameter("Satzartid", "10")
        IUM.AddDataParameter("Satzarttext", "Miete")
        IUM.AddDataParameter("Buchungsart", "+")
        IUM.PerformInsert()

        ' GetSatzartenByID gives a row view for an existing ID and Nothing for an unknown one, as
        ' "11" is here.
        Dim satzart = DBLayer.GetSatzartenByID(ds, "10")
        Assert.Equal("Miete", satzart("SatzartText"))
        ' SatzartDisplay joins ID, text and Buchungsart with " / ".
        Assert.Equal("10 / Miete / +", DBLayer.GetAlleSatzarten(ds).Rows(0)("SatzartDisplay"))
        Assert.Null(DBLayer.GetSatzartenByID(ds, "11"))

        satzart.Row("SatzartText") = "Pacht"
        ' The ID changes along with the text, and the row is then found under its new ID 11.
        satzart.Row("SatzartID") = "11"
        Assert.True(DBLayer.UpdateSatzart(ds, satzart.Row))
        Assert.Equal("Pacht", DBLayer.GetSatzartenByID(ds, "11")("SatzartText"))

        ' Deleting by AutoID empties the list again.
        Assert.True(DBLayer.DeleteSatzartByAutoID(ds, CInt(satzart("AutoID"))))
        Assert.Equal(0, DBLayer.GetAlleSatzarten(ds).Rows.Count)
    End Sub

    Private Shared Function Quittiert(ds As ISHDataSource) As Dictionary(Of Integer, Object)
        ' Reads IsQuittiert straight from the table, positions included, so DBNull shows wherever
        ' the flag was never set.
        Return ds.RunQuery("select AutoID, IsQuittiert from T_RV_RECHNUNGEN").Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("AutoID")), Function(r) r("IsQuittiert"))
    End Function

    <Fact>
    Public Sub QuittierenUndAufhebenMitPositionen()
        Dim ds = Db.Fresh()
        Dim a = Db.Rechnung(ds)
        Dim posA = Db.Rechnung(ds, "IsPos", 1, "ParentID", a)
        Dim b = Db.Rechnung(ds)
        Dim c = Db.Rechnung(ds)

        ' The list as MenuItemQuittieren builds it.
        DBLayer.SetISQuittiert(ds, a & "," & b, 1)
        Dim q = Quittiert(ds)
        ' Setting a also sets its position posA, and c, which is not in the list, keeps DBNull.
        Assert.True(CBool(q(a)) AndAlso CBool(q(posA)) AndAlso CBool(q(b)))
        Assert.True(IsDBNull(q(c)))
        Assert.Equal({a, b}, Filter(ds, quittiert:=1))

        ' As MenuItemQuittierenAufheben passes it.
        DBLayer.SetISQuittiert(ds, b.ToString, Nothing)
        q = Quittiert(ds)
        ' Clearing writes DBNull rather than False, and a, which is not in the list, keeps True.
        Assert.True(IsDBNull(q(b)))
        Assert.True(CBool(q(a)))
        ' Quittiert 2 counts b's DBNull as not quittiert, alongside c.
        Assert.Equal({b, c}, Filter(ds, quittiert:=2))

        DBLayer.SetISQuittiert(ds, a.ToString, Nothing)
        ' Clearing a also clears posA, just as setting did.
        Assert.True(IsDBNull(Quittiert(ds)(posA)))
    End Sub

    <Fact>
    Public Sub GeloeschteZusatzinfoUndPositionVerschwinden()
        Dim ds = Db.Fresh()
        Dim kopf = Db.Rechnung(ds)
        Dim pos = Db.Rechnung(ds, "IsPos", 1, "ParentID", kopf)
        Db.Insert(ds, "T_RV_ZUSATZINFO", "RechnungsID", kopf, "Info", "Abnahme")
        Db.Insert(ds, "T_RV_ZUSATZINFO", "RechnungsID", kopf, "Info", "Prüfung")

        ' Info row 1 has the same number as the head invoice: only the info row may go.
        Dim infos = DBLayer.GetRechnungZusatzinfo(ds, kopf)
        infos.Select("Info='Abnahme'")(0).Delete()
        Assert.True(DBLayer.InsertUpdateRechnungZusatzInfo(ds, infos, KopfZeile(kopf)))
        Assert.Equal({"Prüfung"}, DBLayer.GetRechnungZusatzinfo(ds, kopf).Rows.Cast(Of DataRow).Select(Function(r) r("Info").ToString))
        ' Two rows are left, kopf and pos: the info delete removed nothing from T_RV_RECHNUNGEN,
        ' not even the head whose AutoID the deleted info row shares.
        Assert.Equal(2, ds.RunQuery("select * from T_RV_RECHNUNGEN").Rows.Count)

        Dim positionen = DBLayer.GetPositionenByRechnungsID(ds, kopf)
        positionen.Rows(0).Delete()
        ' Deleting the position through the position save removes its T_RV_RECHNUNGEN row and
        ' leaves the head with its remaining info row, Prüfung.
        Assert.True(DBLayer.InsertUpdateRechnungPosition(ds, positionen, KopfZeile(kopf), False))
        Assert.Equal(0, DBLayer.GetPositionenByRechnungsID(ds, kopf).Rows.Count)
        Assert.Equal({kopf}, ds.RunQuery("select AutoID from T_RV_RECHNUNGEN").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        Assert.Equal(1, DBLayer.GetRechnungZusatzinfo(ds, kopf).Rows.Count)

        ' A delete that fails is reported as failed.
        infos = DBLayer.GetRechnungZusatzinfo(ds, kopf)
        infos.Rows(0).Delete()
        ' Against Db.OhneDatenbank the pending delete cannot be carried out, and the save returns
        ' False.
        Assert.False(DBLayer.InsertUpdateRechnungZusatzInfo(Db.OhneDatenbank, infos, KopfZeile(kopf)))
    End Sub
End Class
