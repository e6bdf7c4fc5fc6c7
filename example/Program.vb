Imports System.Windows.Forms.Integration
Imports ISH.PlugInLib
Imports ISH.XMLStructure
Imports Rechnungsverwaltung.Core

''' <summary>
''' Does the host's part: opens the database (RV_DB), makes the plug-in manager and shows the
''' invoice list in a WinForms main window.
''' </summary>
Public Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        ' The Excel stand-in must be loaded for CreateObject("Excel.Application") to find it.
        GC.KeepAlive(GetType(Excel.Application))
        Dim ds As New ISHDataSource()
        Dim main As New Form With {.Text = "Rechnungsverwaltung", .Width = 1200, .Height = 800}
        main.Controls.Add(New ElementHost With {.Dock = DockStyle.Fill, .Child = New RechnungList(ds, PlugInManager.Instance)})
        Application.Run(main)
    End Sub
End Module
