Public Class DBLayerTests

    Private Shared Function Filter(ds As ISH.XMLStructure.ISHDataSource, Optional jahr As String = "Alle", Optional typ As EnumRechnungstyp = EnumRechnungstyp.Baurechnung,
                                   Optional offen As Boolean = False, Optional geschlossen As Boolean = False, Optional alle As Boolean = True,
                                   Optional liegid As String = "", Optional typText As String = "", Optional satzart As Integer = 0,
                                   Optional firmaIntern As String = "", Optional sofort As String = "", Optional firmenID As Integer = -1,
                                   Optional quittiert As Integer = -1, Optional vorbuchNr As String = "") As DataView
        Return DBLayer.GetRechnungenByFilter(ds, jahr, typ, offen, geschlossen, alle, liegid, typText, satzart, firmaIntern, sofort, firmenID, quittiert, vorbuchNr)
    End Function

    <Fact>
    Public Sub RechnungslisteFiltert()
        Dim ds = Db.Fresh()
        Dim a = Db.Rechnung(ds, "Rechnungstyp", 1, "VorbuchNrJahr", "2024", "Vorbuchnr", "240001")
        Dim b = Db.Rechnung(ds, "Rechnungstyp", 2, "VorbuchNrJahr", "2025", "Vorbuchnr", "250001", "DatumReAusgang", Now, "Abteilung", "ABT")
        Dim all = Filter(ds)
        Assert.Equal({a, b}, Db.Ids(all))
    End Sub
End Class
