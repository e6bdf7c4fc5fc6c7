' Registers an elements data provider with a fixed provider name and organisational-area name, and
' reports through flag properties which publish and query modes it offers. The two-argument
' constructor keeps the plug-in manager and data source in private fields, while the parameterless
' one leaves them Nothing. A system-date change handler forwards to the internal publish routine,
' and QueryData throws NotImplementedException, matching SupportsQuery returning False.
Imports ISH.XMLStructure
Imports ISH.XMLStructure.XMLDocument
Imports ISH.PlugInLib
Imports RVBLL = RKVView.BLL
Imports DAO = RKVView.GlobalDaos
Imports XMD = ISH.ObjectLibrary

Namespace Mietflaechenmanagement


    Public Class MietDataProvider
        Implements IElementsDataProvider


        ''' <summary>
        ''' Leaves m_PManager and m_ds as Nothing, so any code that needs the manager or data source
        ''' requires the other constructor.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Stores both references unchanged in the private fields declared at the end of the class.
        ''' </summary>
        Public Sub New(PManager As PlugInManager, ds As ISHDataSource)
            m_PManager = PManager
            m_ds = ds
        End Sub

        ''' <summary>
        ''' Name des Dataproviders
        ''' </summary>
        Public ReadOnly Property Name() As String Implements IElementsDataProvider.Name
            Get
                ' Constant identifier returned through the interface, the same string on every
                ' call.
                Return "MietManData"
            End Get
        End Property

        ''' <summary>
        ''' Name des Organisationsbereichs
        ''' </summary>
        Public ReadOnly Property ProvidedName() As String Implements IElementsDataProvider.ProvidedName
            Get
                Return "Rechnungsverwaltung"
            End Get
        End Property

        ''' <summary>
        ''' Zusatzname 2
        ''' </summary>
        Public ReadOnly Property ProvidedName2() As String Implements IElementsDataProvider.ProvidedName2
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Zusatzname 3
        ''' </summary>
        Public ReadOnly Property ProvidedName3() As String Implements IElementsDataProvider.ProvidedName3
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Valchanged event at sysevent elements manager
        ''' </summary>
        Friend Sub OnSysDateChanged(ByVal sender As Object, ByVal e As System.EventArgs)

                ' The arguments are ignored, so every raised change leads to the same internal
                ' publish call.
                Me.PublishAllInternal()

        End Sub

        Friend Sub PublishAllInternal()
        End Sub

        Public Function PublishAll(Doc As XMLDoc) As Integer Implements IElementsDataProvider.PublishAll

        End Function

        Public Function PublishData(Doc As XMLDoc) As Integer Implements IElementsDataProvider.PublishData

        End Function
        Public Function PublishData(data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData

        End Function


        Public Function QueryData(Doc As ISH.XMLStructure.XMLDocument.XMLDoc) As Object Implements IElementsDataProvider.QueryData
            ' Callers are expected to check SupportsQuery, which reports False, before invoking
            ' this.
            Throw New NotImplementedException
        End Function

        ''' <summary>
        ''' Publishing is reported as supported by document and for all data, but not by data list.
        ''' </summary>
        Public ReadOnly Property SupportsPublishDataByData() As Boolean Implements IElementsDataProvider.SupportsPublishDataByData
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SupportsPublishDataByDoc() As Boolean Implements IElementsDataProvider.SupportsPublishDataByDoc
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SupportsPulishAll() As Boolean Implements IElementsDataProvider.SupportsPulishAll
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SupportsQuery() As Boolean Implements IElementsDataProvider.SupportsQuery
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Assigned only in the two-argument constructor and otherwise Nothing.
        ''' </summary>
        Private m_PManager As PlugInManager
        Private m_ds As ISHDataSource
    End Class
End Namespace
