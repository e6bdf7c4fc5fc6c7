' Stand-ins for the host application's services and controls (namespaces ISH, ISH.PlugInLib,
' ISHPlugIn, Secure.Interface): plain, they let the plug-in run and do no more; the settings and the
' session keep real values.

Namespace ISH
    ''' <summary>Writes type, text and exception to standard error.</summary>
    Public Class LogHandler
        Public Shared Sub LogError(source As Type, text As String, ex As Exception)
            Console.Error.WriteLine(source.FullName & ": " & text & vbNewLine & If(ex Is Nothing, "", ex.ToString))
        End Sub

        Public Shared Sub ShowError(source As Type, text As String, ex As Exception)
            LogError(source, text, ex)
        End Sub
    End Class

    ''' <summary>The host's settings: the start program's appSettings value for the key, else the default.</summary>
    Public Class PropertyService
        Public Shared Function [Get](key As String, defaultValue As Object) As Object
            Return If(Configuration.ConfigurationManager.AppSettings(key), defaultValue)
        End Function

        Public Shared Function [Get](Of T)(key As String, defaultValue As T) As T
            Dim value As String = Configuration.ConfigurationManager.AppSettings(key)
            If value Is Nothing Then Return defaultValue
            Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        End Function
    End Class

    ''' <summary>Values kept for the session, in memory.</summary>
    Public Class SessionService
        Private Shared ReadOnly m_Values As New Dictionary(Of String, Object)

        Public Shared Function [Get](key As String) As Object
            Dim value As Object = Nothing
            m_Values.TryGetValue(key, value)
            Return value
        End Function

        Public Shared Sub [Set](key As String, value As Object)
            m_Values(key) = value
        End Sub
    End Class

    Public Class ISH_DataGridView
        Inherits DataGridView
    End Class

    Public Class ISH_TreeView
        Inherits TreeView
    End Class

    Public Class DataGridFilterBox
        Inherits TextBox

        Public Property Datagrid As DataGridView
        Public Property ExcludeColumns As String()
        Public Property FilterDelay As Integer
        Public Property FilterLabel As Label
        Public Property FilterPrefix As String
        Public Property FilterPrefixOr As Boolean
        Public Property ManualFilter As String
        Public Property ManualFilterOr As Boolean
        Public Property SetFiltertext As String
    End Class
End Namespace

Namespace ISH.ISH_Theming
    Public Class Theming
        Public Shared ReadOnly Property CurrentTheme As New Theming

        Public ReadOnly Property AccentColor As Color = SystemColors.ActiveCaption
    End Class
End Namespace

Namespace ISH.XMLStructure.XMLDocument
    Public Class XMLDoc
    End Class
End Namespace

Namespace ISH.PlugInLib
    Public Class PlugInManager
        Public Shared ReadOnly Property Instance As New PlugInManager
        Public Shared Property ReportsPath As String = ""

        Public ReadOnly Property SecurityProvider As New ISHPlugIn.LROOESecurityProvider
    End Class

    Public Interface IElementsDataProvider
        ReadOnly Property Name As String
        ReadOnly Property ProvidedName As String
        ReadOnly Property ProvidedName2 As String
        ReadOnly Property ProvidedName3 As String
        ReadOnly Property SupportsPublishDataByData As Boolean
        ReadOnly Property SupportsPublishDataByDoc As Boolean
        ReadOnly Property SupportsPulishAll As Boolean
        ReadOnly Property SupportsQuery As Boolean
        Function PublishAll(Doc As XMLStructure.XMLDocument.XMLDoc) As Integer
        Function PublishData(Doc As XMLStructure.XMLDocument.XMLDoc) As Integer
        Function PublishData(data As IList) As Integer
        Function QueryData(Doc As XMLStructure.XMLDocument.XMLDoc) As Object
    End Interface
End Namespace

Namespace Secure.Interface
    Public Interface ISecurityPolicy
        ReadOnly Property AllowRead As Boolean
        ReadOnly Property AllowWrite As Boolean
        ReadOnly Property GroupLevel As Integer
    End Interface
End Namespace

Namespace ISHPlugIn
    ''' <summary>One user, ID 1, with full rights everywhere.</summary>
    Public Class LROOESecurityProvider
        Public Class User
            Public ReadOnly Property ID As Integer = 1
        End Class

        Public Shared ReadOnly Property CurrentUser As New User

        Public Shared Function GetInheritedSecPolicy(name As String) As LROOESecurityPolicy
            Return New LROOESecurityPolicy
        End Function

        Public Shared Function GetInheritedSecPolicyProjectDependend(name As String, project As String) As LROOESecurityPolicy
            Return New LROOESecurityPolicy
        End Function
    End Class

    Public Class LROOESecurityPolicy
        Implements Secure.Interface.ISecurityPolicy

        Public ReadOnly Property AllowRead As Boolean = True Implements Secure.Interface.ISecurityPolicy.AllowRead
        Public ReadOnly Property AllowWrite As Boolean = True Implements Secure.Interface.ISecurityPolicy.AllowWrite
        Public ReadOnly Property GroupLevel As Integer = 0 Implements Secure.Interface.ISecurityPolicy.GroupLevel
    End Class
End Namespace
