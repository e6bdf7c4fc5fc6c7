''' <summary>
''' Walks DBLayerKonto through one scenario on a fresh database. Konto rows are inserted, listed in
''' KONTO_NAME order and renamed. A tree of KONTO_BEREICH rows is built under a root, and one node
''' is moved under its sibling. A Konto is assigned to two nodes, and the count shows in cntZuw.
''' Deleting an assignment, a node or a Konto takes the matching assignments with it, and each step
''' is read back through the same class.
''' </summary>
Public Class DBLayerKontoTests

    ''' <summary>
    ''' Single throws if no node or more than one node has that name, so every name in this scenario
    ''' is distinct.
    ''' </summary>
    Private Shared Function Bereich(ds As ISH.XMLStructure.ISHDataSource, name As String) As DataRow
        Return DBLayerKonto.GetKontoBereiche(ds).Rows.Cast(Of DataRow).Single(Function(r) r("KONTO_BEREICH_NAME").ToString = name)
    End Function

    <Fact>
    Public Sub KontenBereicheUndZuweisungen()
        Dim ds = Db.Fresh()
        Assert.True(DBLayerKonto.InsertKonto(ds, "4711"))
        Assert.True(DBLayerKonto.InsertKonto(ds, "0815"))
        Dim konten = DBLayerKonto.GetKontoAlle(ds)
        ' The list is sorted by KONTO_NAME, so "0815" comes first and Rows(1) is 4711.
        Assert.Equal({"0815", "4711"}, konten.Rows.Cast(Of DataRow).Select(Function(r) r("KONTO_NAME").ToString))
        Dim konto = konten.Rows(1)
        Dim kontoUid = konto("KONTO_UID").ToString

        konto("KONTO_NAME") = "Heizung"
        Assert.True(DBLayerKonto.UpdateKontodaten(ds, konto))
        ' Heizung still sorts after 0815 because digits come before letters, so Rows(1) is still
        ' the renamed row.
        Assert.Equal("Heizung", DBLayerKonto.GetKontoAlle(ds).Rows(1)("KONTO_NAME"))

        ' The root goes in through Db.Insert without a parent, and Nord and Süd then take its UID
        ' as their parent.
        Db.Insert(ds, "T_FM_KONTEN_BEREICH", "KONTO_BEREICH_NAME", "Wurzel")
        Dim wurzel = Bereich(ds, "Wurzel")("KONTO_BEREICH_UID").ToString
        DBLayerKonto.InsertNeuenBereich(ds, "Nord", wurzel)
        DBLayerKonto.InsertNeuenBereich(ds, "Süd", wurzel)
        Dim nord = Bereich(ds, "Nord")("KONTO_BEREICH_UID").ToString
        Dim sued = Bereich(ds, "Süd")("KONTO_BEREICH_UID").ToString
        Assert.Equal(wurzel, Bereich(ds, "Nord")("KONTO_BEREICH_PARENT_UID").ToString)

        ' The first UID is the new parent and the second is the node that moves, so Süd now hangs
        ' under Nord.
        Assert.True(DBLayerKonto.SetNewBereichParentID(ds, nord, sued))
        Assert.Equal(nord, Bereich(ds, "Süd")("KONTO_BEREICH_PARENT_UID").ToString)

        Assert.True(DBLayerKonto.InsertKontoBereichZuweisung(ds, kontoUid, nord))
        Assert.True(DBLayerKonto.InsertKontoBereichZuweisung(ds, kontoUid, sued))
        ' cntZuw comes back as a 64-bit count (2L); 0815 has no assignments and shows 0, not
        ' DBNull.
        Assert.Equal(2L, DBLayerKonto.GetKontoAlle(ds).Rows(1)("cntZuw"))
        Assert.Equal(0L, DBLayerKonto.GetKontoAlle(ds).Rows(0)("cntZuw"))
        Assert.Equal(2, DBLayerKonto.GetKontoBereicheZuweisungen(ds, kontoUid).Rows.Count)

        Assert.True(DBLayerKonto.DeletetKontoBereichZuweisung(ds, kontoUid, nord))
        Assert.Equal({sued}, DBLayerKonto.GetKontoBereicheZuweisungen(ds, kontoUid).Rows.Cast(Of DataRow).Select(Function(r) r("KONTO_BEREICH_UID").ToString))

        ' Deleting Süd leaves Wurzel and Nord. It also removes the last assignment, Süd's, because
        ' Nord's was deleted above.
        Assert.True(DBLayerKonto.DelBereichByBereichUID(ds, sued))
        Assert.Equal(2, DBLayerKonto.GetKontoBereiche(ds).Rows.Count)
        Assert.Equal(0, DBLayerKonto.GetKontoBereicheZuweisungen(ds, kontoUid).Rows.Count)

        ' Nord is assigned again so that the next delete shows that removing the Konto also
        ' removes its assignments; only 0815 stays.
        DBLayerKonto.InsertKontoBereichZuweisung(ds, kontoUid, nord)
        Assert.True(DBLayerKonto.DeleteKontoByKontoUID(ds, kontoUid))
        Assert.Equal(1, DBLayerKonto.GetKontoAlle(ds).Rows.Count)
        Assert.Equal(0, DBLayerKonto.GetKontoBereicheZuweisungen(ds, kontoUid).Rows.Count)
    End Sub
End Class
