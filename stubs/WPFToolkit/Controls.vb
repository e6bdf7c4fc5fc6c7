' Stand-in for the WPF Toolkit's DataGrid (assembly WPFToolkit): plain subclasses of WPF's own
' DataGrid controls under the toolkit's names and XML namespace.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Microsoft.Windows.Controls")>

Namespace Microsoft.Windows.Controls
    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class

    Public Class DataGridTextColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class

    Public Class DataGridTemplateColumn
        Inherits System.Windows.Controls.DataGridTemplateColumn
    End Class
End Namespace
