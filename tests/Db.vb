Imports System.Globalization
Imports System.Threading
Imports ISH.XMLStructure

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test database (stubs/db/setup.sh): each test empties the tables and makes its own rows.
''' </summary>
Public Module Db
    Private ReadOnly Tables As String() = {"T_RV_RECHNUNGEN", "T_RV_SATZARTEN", "T_RV_ZUSATZINFO", "T_RV_ZUSATINFO_DEFAULT",
        "T_RV_FIRMA_INTERN", "T_RV_KOSTENARTEN", "T_RV_SUBKONTO", "T_FM_KONTEN", "T_FM_KONTEN_BEREICH", "T_FM_KONTEN_BEREICH_ASSIGN",
        "T_LIEGENSCHAFT", "T_OBJEKT", "T_FIRMENVERWALTUNG", "T_BAUP_PROJEKTDATEN", "T_BAUP_PROJEKTSTAMMDATEN", "T_FMS_PERSON",
        "T_DOC_EXT", "T_KOSTEN", "ATV_AUFTRAG", "ATV_POS_RECHNUNG"}

    Public Function Fresh() As ISHDataSource
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Dim ds As New ISHDataSource
        ds.ExcecuteNonQuery("truncate " & String.Join(", ", Tables) & " restart identity")
        Return ds
    End Function

    ''' <summary>Inserts one row and returns its new AutoID, if the table has one.</summary>
    Public Function Insert(ds As ISHDataSource, table As String, ParamArray columnsAndValues As Object()) As Integer
        Dim m As New ISH.BLL.InsertUpateManager(ds, table)
        For i As Integer = 0 To columnsAndValues.Length - 1 Step 2
            m.AddDataParameter(CStr(columnsAndValues(i)), columnsAndValues(i + 1))
        Next
        m.PerformInsert()
        If table.StartsWith("T_RV_") Then Return ISH.BLL.FMCommon.GetMaxAutoIDFromTable(ds, table, If(table = "T_RV_ZUSATZINFO", "ID", "AutoID"))
        Return 0
    End Function

    ''' <summary>An invoice head row with the given columns.</summary>
    Public Function Rechnung(ds As ISHDataSource, ParamArray columnsAndValues As Object()) As Integer
        Return Insert(ds, "T_RV_RECHNUNGEN", columnsAndValues.Concat({"CRDAT", Now}).ToArray)
    End Function

    ''' <summary>A data source whose database does not exist, so that every statement fails.</summary>
    Public Function OhneDatenbank() As ISHDataSource
        Return New ISHDataSource(If(Environment.GetEnvironmentVariable("RV_DB"), ISHDataSource.DefaultConnectionString) & ";Database=rv_fehlt")
    End Function

    Public Function Ids(view As DataView) As List(Of Integer)
        Return view.Cast(Of DataRowView).Select(Function(r) CInt(r("AutoID"))).OrderBy(Function(i) i).ToList
    End Function
End Module
