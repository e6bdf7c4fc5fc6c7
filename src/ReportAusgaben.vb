' Builds an Excel invoice report through late-bound COM automation. ExcelReportRechnung starts
' Excel, sets the column number formats and loads the invoices through DBLayer.GetAlleRechnungen.
' It then reads the target range into an array, has ExcelReportUeberschrift fill row 1 with
' headers and ExcelReportDaten fill one row per invoice, and writes the array back in a single
' call. Header order, data column order and the column formats are all tied by position, so all
' three must change together. AnzeigeDoubleWerte turns numeric text into doubles for the cells.
Imports System.Data.SqlClient
Imports ISH.XMLStructure
Public Class ReportAusgaben
    ''' <summary>
    ''' ReportIDs, dtvon and dtbis are only passed on to GetAlleRechnungen. ExcelSpeicherort is used
    ''' only when MsgAusgabe is False.
    ''' </summary>
    Public Shared Sub ExcelReportRechnung(ByVal ds As ISHDataSource, ByVal ReportIDs As String,
                                               ByVal MsgAusgabe As Boolean, ByVal ExcelSpeicherort As String,
                                               ByVal dtvon As String, ByVal dtbis As String)
        ' These variables have no type, so they are Object and every Excel call on them is
        ' late-bound.
        Dim xlapp, xlbook, xlsheet, oRange
        Try
            xlapp = CreateObject("Excel.Application")
            xlapp.Visible = True
            xlapp.Workbooks.Add()

            ' Worksheets on the application resolves against the active workbook, which is the one
            ' just added.
            xlbook = xlapp.Workbooks(1)
            xlsheet = xlapp.Worksheets(1)
            ' zeile is the array row index. It starts at 2 because row 1 holds the headers.
            Dim zeile As Integer = 2
            oRange = xlsheet.Columns("C:C")
            oRange.NumberFormat = "@"
            oRange = xlsheet.Columns("G:G")
            oRange.NumberFormat = "@"
            oRange = xlsheet.Columns("I:I")
            oRange.NumberFormat = "@"
            oRange = xlsheet.Columns("J:J")
            oRange.NumberFormat = "@"
            ' Date columns K, V, AE, AH and AJ match the positions where ExcelReportDaten writes
            ' Rechnungsdatum, Valutadatum, DatumReAusgang, Per and DatumGarantie (11, 22, 31, 34,
            ' 36).
            oRange = xlsheet.Columns("K:K")
            oRange.NumberFormat = "dd.MM.yyyy"
            oRange = xlsheet.Columns("V:V")
            oRange.NumberFormat = "dd.MM.yyyy"
            oRange = xlsheet.Columns("AE:AE")
            oRange.NumberFormat = "dd.MM.yyyy"
            oRange = xlsheet.Columns("AH:AH")
            oRange.NumberFormat = "dd.MM.yyyy"
            oRange = xlsheet.Columns("AJ:AJ")
            oRange.NumberFormat = "dd.MM.yyyy"

            ' The loop below walks the DataView's underlying table, so rows appear in table order
            ' rather than in any sort or filter set on the view.
            Dim Rechnungen As DataView = DBLayer.GetAlleRechnungen(ds, ReportIDs, dtvon, dtbis)
            Dim tab As DataTable = Rechnungen.Table
            ' Reading Value2 of a multi-cell range returns a 1-based two-dimensional array of that
            ' size. That gives an array indexed (row, column) in worksheet coordinates. With 3
            ' invoices the range is A1:BE13: row 1 holds headers, rows 2 to 4 hold data, and the
            ' spare rows and column BE (57) stay empty.
            Dim obj As System.Array = xlsheet.Range("A1:BE" & tab.Rows.Count + 10).Value2
            ExcelReportUeberschrift(obj, 1)
            For Each row As DataRow In tab.Rows
                ExcelReportDaten(obj, zeile, row)
                zeile += 1
            Next
            ' Writing the whole array back in one assignment avoids one COM call per cell.
            xlsheet.Range("A1:BE" & tab.Rows.Count + 10).Value2 = obj
            ' AutoFit runs after the values are in place so that widths fit the real content.
            xlsheet.Columns("A:BE").EntireColumn.AutoFit()
            ' Excel was made visible earlier, so in this branch the workbook stays open and
            ' unsaved for the user. The other branch saves it to ExcelSpeicherort and quits Excel
            ' without a message.
            If MsgAusgabe = True Then
                MsgBox("Excelreport erfolgreich.", MsgBoxStyle.Information)
            Else
                xlbook.saveas(FileName:=ExcelSpeicherort)
                xlapp.quit()
            End If

            xlbook = Nothing
            xlapp = Nothing
        Catch ex As Exception
            ' Errors are only logged, not rethrown. An Excel instance started above is quit.
            ISH.LogHandler.LogError(GetType(ReportAusgaben), "Fehler beim Excelreport", ex)
            If xlapp IsNot Nothing Then xlapp.quit()
        End Try
    End Sub
    ''' <summary>
    ''' Writes the 56 column labels into row RowUeberschrift of the array, starting at column 1. y
    ''' advances after every label, so a label's position alone decides its column. Any exception
    ''' here is caught and ignored.
    ''' </summary>
    Public Shared Sub ExcelReportUeberschrift(ByRef x As Array, ByVal RowUeberschrift As Integer)
        Try
            Dim y As Integer = 1
            x(RowUeberschrift, y) = "RechnungstypID" : y += 1
            x(RowUeberschrift, y) = "Rechnungstyp" : y += 1
            x(RowUeberschrift, y) = "Projektnr" : y += 1
            x(RowUeberschrift, y) = "Projektname" : y += 1
            x(RowUeberschrift, y) = "Bereich" : y += 1
            x(RowUeberschrift, y) = "Bereichtext" : y += 1
            x(RowUeberschrift, y) = "Liegid" : y += 1
            x(RowUeberschrift, y) = "Objektbezeichnung" : y += 1
            x(RowUeberschrift, y) = "KostenstellenID" : y += 1
            x(RowUeberschrift, y) = "Rechnungsnr." : y += 1
            x(RowUeberschrift, y) = "Rechnungsdatum" : y += 1
            x(RowUeberschrift, y) = "Auftragsnr." : y += 1
            x(RowUeberschrift, y) = "SatzartID" : y += 1
            x(RowUeberschrift, y) = "Satzarttext" : y += 1
            x(RowUeberschrift, y) = "Vorbuchnr. Jahr" : y += 1
            x(RowUeberschrift, y) = "Vorbuchnr." : y += 1
            x(RowUeberschrift, y) = "Kreditoren" : y += 1
            x(RowUeberschrift, y) = "FirmenID" : y += 1
            x(RowUeberschrift, y) = "Firmenname" : y += 1
            x(RowUeberschrift, y) = "Bemerkung" : y += 1
            x(RowUeberschrift, y) = "Rechnungstext" : y += 1
            x(RowUeberschrift, y) = "Valutadatum" : y += 1
            x(RowUeberschrift, y) = "Nettobetrag" : y += 1
            x(RowUeberschrift, y) = "Mwst" : y += 1
            x(RowUeberschrift, y) = "Bruttobetrag" : y += 1
            x(RowUeberschrift, y) = "Skonto Nettobetrag" : y += 1
            x(RowUeberschrift, y) = "Skonto" : y += 1
            x(RowUeberschrift, y) = "Anweisungsbetrag" : y += 1
            x(RowUeberschrift, y) = "IVAOINr" : y += 1
            x(RowUeberschrift, y) = "Genehmigungsart" : y += 1
            x(RowUeberschrift, y) = "DatumReAusgang" : y += 1
            x(RowUeberschrift, y) = "Abteilung" : y += 1
            x(RowUeberschrift, y) = "Haftruecklass" : y += 1
            x(RowUeberschrift, y) = "Per" : y += 1
            x(RowUeberschrift, y) = "Bankverbindung" : y += 1
            x(RowUeberschrift, y) = "DatumGarantie" : y += 1
            x(RowUeberschrift, y) = "Bauschaden" : y += 1
            x(RowUeberschrift, y) = "Sachbearbeiter" : y += 1
            x(RowUeberschrift, y) = "CRUID" : y += 1
            x(RowUeberschrift, y) = "CRDAT" : y += 1
            x(RowUeberschrift, y) = "CHUID" : y += 1
            x(RowUeberschrift, y) = "CHDAT" : y += 1
            x(RowUeberschrift, y) = "Auftragssumme" : y += 1
            x(RowUeberschrift, y) = "Auftragssumme2" : y += 1
            x(RowUeberschrift, y) = "Firma 1 Adresse" : y += 1
            x(RowUeberschrift, y) = "Firma 1 PLZ" : y += 1
            x(RowUeberschrift, y) = "Firma 1 Ort" : y += 1
            x(RowUeberschrift, y) = "Firma 2 Adresse" : y += 1
            x(RowUeberschrift, y) = "Firma 2 PLZ" : y += 1
            x(RowUeberschrift, y) = "Firma 2 Ort" : y += 1
            x(RowUeberschrift, y) = "Bewilligte Summe" : y += 1
            x(RowUeberschrift, y) = "Bewilligung Durch" : y += 1
            x(RowUeberschrift, y) = "Bewilligte Summe 2" : y += 1
            x(RowUeberschrift, y) = "Bewilligung Durch 2" : y += 1
            x(RowUeberschrift, y) = "Firma Intern" : y += 1
            x(RowUeberschrift, y) = "Besonderheit" : y += 1
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Writes one invoice into array row Rowidx, columns 1 to 56. An exception is logged, leaving
    ''' the rest of that row empty while later rows are still written.
    ''' </summary>
    Public Shared Sub ExcelReportDaten(ByRef x As Array, ByVal Rowidx As Integer, ByVal dr As DataRow)
        ' y is the current column. Every branch below advances it by exactly the number of cells
        ' it writes, which keeps later fields in their columns.
        Try
            Dim y As Integer = 1
            Dim dt As Date
            ' ToString on a DBNull value gives an empty string, so null text fields become empty
            ' cells.
            x(Rowidx, y) = dr.Item("Rechnungstyp").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Rechnungstypbeschreibung").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Projektnr").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Projektname").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Bereich").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Bereichtext").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Liegid").ToString() : y += 1
            x(Rowidx, y) = dr.Item("objektbez").ToString() : y += 1
            x(Rowidx, y) = dr.Item("KostenstellenID").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Rechnungsnr").ToString() : y += 1
            ' Date fields are written as Date values so the dd.MM.yyyy column format applies. Null
            ' becomes "", and y is advanced after the If block for both cases.
            If IsDBNull(dr.Item("Rechnungsdatum")) = False Then
                dt = dr.Item("Rechnungsdatum")
                x(Rowidx, y) = dt
            Else
                x(Rowidx, y) = ""
            End If
            y += 1
            x(Rowidx, y) = dr.Item("Auftragsnr").ToString() : y += 1
            x(Rowidx, y) = dr.Item("SatzartID").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Satzarttext").ToString() : y += 1
            x(Rowidx, y) = dr.Item("VorbuchNrJahr").ToString() : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Vorbuchnr").ToString()) : y += 1
            x(Rowidx, y) = dr.Item("Kreditoren").ToString() : y += 1
            ' When a manually entered company name exists, the FirmenID column is left empty and
            ' the manual name goes into the name column. Otherwise the ID and the FirmennameCombo
            ' name are used. Both branches write two cells.
            If dr.Item("FirmennameManuelleEingabe").ToString() <> System.String.Empty Then
                x(Rowidx, y) = "" : y += 1
                x(Rowidx, y) = dr.Item("FirmennameManuelleEingabe").ToString() : y += 1
            Else
                x(Rowidx, y) = dr.Item("FirmenID").ToString() : y += 1
                x(Rowidx, y) = dr.Item("FirmennameCombo").ToString() : y += 1
            End If
            x(Rowidx, y) = dr.Item("Bemerkung").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Rechnungstext").ToString() : y += 1
            If IsDBNull(dr.Item("Valutadatum")) = False Then
                dt = dr.Item("Valutadatum")
                x(Rowidx, y) = dt
            Else
                x(Rowidx, y) = ""
            End If
            y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Nettobetrag").ToString()) : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Mwst").ToString()) : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Bruttobetrag").ToString()) : y += 1
            ' Skonto Nettobetrag is Nettobetrag times the skonto percentage over 100, computed
            ' with late-bound Object arithmetic. For example, 1000 and 2 give 1000 * 2 / 100 = 20.
            ' If either value is null the cell is "".
            If IsDBNull(dr.Item("skonto")) = False AndAlso IsDBNull(dr.Item("Nettobetrag")) = False Then
                x(Rowidx, y) = (dr.Item("Nettobetrag") * dr.Item("skonto")) / 100
            Else
                x(Rowidx, y) = ""
            End If
            y += 1
            ' Column 27 shows the skonto percentage itself, while column 26 above holds the
            ' derived amount.
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Skonto").ToString()) : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Anweisungsbetrag").ToString()) : y += 1
            x(Rowidx, y) = dr.Item("IVAOINr").ToString() : y += 1
            x(Rowidx, y) = dr.Item("Genehmigungsart").ToString() : y += 1
            If IsDBNull(dr.Item("DatumReAusgang")) = False Then
                dt = dr.Item("DatumReAusgang")
                x(Rowidx, y) = dt
            Else
                x(Rowidx, y) = ""
            End If
            y += 1
            x(Rowidx, y) = dr.Item("Abteilung").ToString() : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Haftruecklass").ToString()) : y += 1
            If IsDBNull(dr.Item("per")) = False Then
                dt = dr.Item("per")
                x(Rowidx, y) = dt
            Else
                x(Rowidx, y) = ""
            End If
            y += 1
            x(Rowidx, y) = dr.Item("Bankverbindung").ToString() : y += 1
            If IsDBNull(dr.Item("DatumGarantie")) = False Then
                dt = dr.Item("DatumGarantie")
                x(Rowidx, y) = dt
            Else
                x(Rowidx, y) = ""
            End If
            y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("Bauschaden").ToString()) : y += 1
            ' The ident field fills column 38, the column under the label "Sachbearbeiter".
            x(Rowidx, y) = dr.Item("ident").ToString() : y += 1
            x(Rowidx, y) = dr.Item("CRUID").ToString() : y += 1
            x(Rowidx, y) = dr.Item("CRDAT").ToString() : y += 1
            x(Rowidx, y) = dr.Item("CHUID").ToString() : y += 1
            x(Rowidx, y) = dr.Item("CHDAT").ToString() : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("auftragssumme").ToString()) : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("auftragssumme2").ToString()) : y += 1
            x(Rowidx, y) = dr.Item("firma1adr").ToString() : y += 1
            x(Rowidx, y) = dr.Item("firma1plz").ToString() : y += 1
            x(Rowidx, y) = dr.Item("firma1ort").ToString() : y += 1
            x(Rowidx, y) = dr.Item("firma2adr").ToString() : y += 1
            x(Rowidx, y) = dr.Item("firma2plz").ToString() : y += 1
            x(Rowidx, y) = dr.Item("firma2ort").ToString() : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("bewilligteSumme").ToString()) : y += 1
            x(Rowidx, y) = dr.Item("bewilligungDurch").ToString() : y += 1
            x(Rowidx, y) = AnzeigeDoubleWerte(dr.Item("bewilligteSumme2").ToString()) : y += 1
            x(Rowidx, y) = dr.Item("bewilligungDurch2").ToString() : y += 1
            x(Rowidx, y) = dr.Item("firmaintern").ToString() : y += 1
            ' Sofortmassnahmen is written at column 56, under the label "Besonderheit", which is
            ' the last column with data.
            x(Rowidx, y) = dr.Item("Sofortmassnahmen").ToString() : y += 1
        Catch ex As Exception
            ISH.LogHandler.LogError(GetType(ReportAusgaben), "Fehler beim Excelreport", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Converts numeric text to a Double for an Excel cell; the return type is Object. Empty input,
    ''' including a DBNull turned into text, gives "". CDbl parses with the current culture, so
    ''' under a German culture "1234,5" becomes 1234.5. Text that fails to convert shows an error
    ''' through LogHandler.ShowError and returns Nothing, which leaves the cell empty.
    ''' </summary>
    Private Shared Function AnzeigeDoubleWerte(ByVal Wert As String)
        Try
            If Wert = System.String.Empty Then Return ""
            Return CDbl(Wert)
        Catch ex As Exception
            ISH.LogHandler.ShowError(GetType(ReportAusgaben), " " & vbCrLf & ex.Message, ex)
        End Try
        Return Nothing
    End Function
End Class
