' Checks the invoice Excel report twice: once by calling ReportAusgaben directly, and once by
' driving FReport through its year boxes, radio button and start button. Each test writes to a
' unique temporary .xlsx file, reads it back through Lesen, and deletes it at the end.
Imports System.IO
Imports System.Windows.Forms
Imports MiniExcelLibs

Public Class ReportTests
    ''' <summary>CreateObject finds the Excel stand-in among the loaded assemblies.</summary>
    Private Shared ReadOnly ExcelStandIn As Type = GetType(Excel.Application)

    ''' <summary>
    ''' Without a header flag, MiniExcel returns every row, including the header, as a dictionary
    ''' keyed by column letter. That is why rows are indexed by letters and data reads skip row 0.
    ''' </summary>
    Private Shared Function Lesen(datei As String) As List(Of IDictionary(Of String, Object))
        Return MiniExcel.Query(datei).Cast(Of IDictionary(Of String, Object)).ToList
    End Function

    <Fact>
    Public Sub ExcelReportDerRechnungen()
        Dim ds = Db.Fresh()
        Db.Insert(ds, "T_FIRMENVERWALTUNG", "Firma", "Bau GmbH")
        Dim manuell = Db.Rechnung(ds, "Rechnungsnr", "R-1", "VorbuchNrJahr", "2024", "Firmenname", "Manuell KG", "Rechnungsdatum", New Date(2024, 2, 29), "Nettobetrag", 1234.5, "Rechnungstyp", 1)
        Dim firma = Db.Rechnung(ds, "Rechnungsnr", "R-2", "VorbuchNrJahr", "2025", "FirmenID", 1, "Nettobetrag", 10.0)
        Dim frueher = Db.Rechnung(ds, "Rechnungsnr", "R-3", "VorbuchNrJahr", "2023")
        Dim datei = Path.Combine(Path.GetTempPath, "Report_" & Guid.NewGuid.ToString("N") & ".xlsx")

        ' With the lower year "2024", R-1 (2024) and R-2 (2025) stay and R-3 (2023) is dropped, so
        ' three rows remain: the header plus two invoices.
        ReportAusgaben.ExcelReportRechnung(ds, manuell & "," & firma & "," & frueher, False, datei, "2024", "Bitte wählen")

        Dim zeilen = Lesen(datei)
        ' Columns A through BD give 26 + 26 + 4 = 56 header cells.
        Assert.Equal(56, zeilen(0).Values.Where(Function(v) v IsNot Nothing).Count)
        Assert.Equal({"RechnungstypID", "Rechnungstyp", "Projektnr"}, {zeilen(0)("A"), zeilen(0)("B"), zeilen(0)("C")})
        Assert.Equal("Besonderheit", zeilen(0)("BD"))
        Assert.Equal(3, zeilen.Count)
        Dim r1 = zeilen.Single(Function(z) "R-1".Equals(z("J")))
        Dim r2 = zeilen.Single(Function(z) "R-2".Equals(z("J")))
        ' R-1 has Rechnungstyp 1 and no FirmenID, so R stays empty and S takes its own Firmenname.
        ' R-2's FirmenID 1 resolves to the firm inserted first.
        Assert.Equal("Baurechnung", r1("B"))
        Assert.Equal(New Date(2024, 2, 29), r1("K"))
        Assert.Equal(1234.5, Convert.ToDouble(r1("W")))
        Assert.Null(r1("R"))
        Assert.Equal("Manuell KG", r1("S"))
        Assert.Equal("1", r2("R").ToString)
        Assert.Equal("Bau GmbH", r2("S"))
        Assert.Equal(10.0, Convert.ToDouble(r2("W")))
        File.Delete(datei)
    End Sub

    <Fact>
    Public Sub SpezialberichteSpeichernDieMarkiertenRechnungen()
        Dim ds = Db.Fresh()
        Dim a = Db.Rechnung(ds, "Rechnungsnr", "R-1", "VorbuchNrJahr", "2023")
        Dim b = Db.Rechnung(ds, "Rechnungsnr", "R-2", "VorbuchNrJahr", "2024")
        Dim c = Db.Rechnung(ds, "Rechnungsnr", "R-3", "VorbuchNrJahr", "2025")
        Dim datei = Path.Combine(Path.GetTempPath, "Spezial_" & Guid.NewGuid.ToString("N") & ".xlsx")

        Using f As New FReport(ds, a & "," & b & "," & c, a & "," & c), antworten As New Antworten(DialogResult.OK)
            f.Show()
            Dim von = Finde(Of ComboBox)(f, "cmbVon")
            Assert.Equal({"Bitte wählen", "2023", "2024", "2025"}, von.Items.Cast(Of DataRowView).Select(Function(r) r("VorbuchNrJahr").ToString))

            ' Without a file Excel stays open with its message and nothing is saved.
            Finde(Of Button)(f, "cmdStart").PerformClick()
            Assert.Equal({"Excelreport erfolgreich."}, antworten.Texte)

            ' All invoices from 2024 on.
            von.SelectedValue = "2024"
            Finde(Of TextBox)(f, "tbSpeicherort").Text = datei
            Finde(Of Button)(f, "cmdStart").PerformClick()
            Assert.Equal({"R-2", "R-3"}, Lesen(datei).Skip(1).Select(Function(z) z("J").ToString).OrderBy(Function(s) s))

            ' The marked ones only, up to 2024.
            Finde(Of RadioButton)(f, "rbMarkiert").Checked = True
            ' Index 0 is the placeholder, so there is no lower bound. rbMarkiert narrows the set
            ' to a and c, and the 2024 upper bound removes R-3.
            von.SelectedIndex = 0
            Finde(Of ComboBox)(f, "cmbBis").SelectedValue = "2024"
            Finde(Of Button)(f, "cmdStart").PerformClick()
            Assert.Equal({"R-1"}, Lesen(datei).Skip(1).Select(Function(z) z("J").ToString))
        End Using
        File.Delete(datei)
    End Sub
End Class
