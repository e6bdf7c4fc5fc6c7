' Code-behind for a WPF invoice detail window. The constructor reads a setting to choose one of
' two view models and makes it the DataContext, then sets the delete column, grid editability and
' copy button from two security policies. On Loaded, and later when net amount, VAT or discount
' change, it recalculates gross, discount and payment amounts from the text boxes. Each result is
' shown formatted and written into the view model's LoadRechnung row. TextChanged recalculation is
' attached only after the first Loaded pass, and the payment amount is recomputed only once one of
' the amount boxes has had focus.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports ISH
Imports ISH.PlugInLib
Imports ISHPlugIn
Imports Secure.Interface

Public Class RechnungDetail
    'Dieses Formular bietet die Möglichkeit zur Erfassung/Änderung von Rechnungen. Im Gegensatz zum frmNewRechnung, auf welchem keine
    'Positionen erfasst werden können und welches erst zur Eingabe dient


    Private m_ds As ISH.XMLStructure.ISHDataSource
    'Das Dataset 
    Private WithEvents m_ViewModel As RechnungMainViewModel

    ''' <summary>
    ''' Only checked in Loaded: in any mode other than Bearbeiten the year box is preset to the
    ''' current year.
    ''' </summary>
    Private m_Status As RechnungList.ModeEnumRechnung
    'Der Status (Bearbeiten oder Neu erfassen) der Detailmaske
    Public Event CloseWindow As EventHandler

    'Ein Secpolicy-Objekt
    Private m_secPolicy As ISecurityPolicy
    ''' <summary>
    ''' Fetched by fixed name in the constructor, separately from the policy passed in, and used
    ''' only for the copy button.
    ''' </summary>
    Private m_secPolicyCopyRechnung As ISecurityPolicy
    'hier wird immer noch mit mehranderen variablen gearbeitet, die momentan schwer zu ersetzen sind.
    Private m_Textchanged As Boolean = False
    'Ein Plugin-Manager
    Private m_PluginManager As PlugInManager

    Sub New(ds As ISH.XMLStructure.ISHDataSource, Rechnung As DataRowView, status As RechnungList.ModeEnumRechnung,
            secPol As ISecurityPolicy, pluginmanager As PlugInManager, twin As Window)
        ' Dieser Aufruf ist für den Designer erforderlich.
        Try
            InitializeComponent()

            ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
            m_ds = ds
            m_Status = status
            m_secPolicy = secPol
            ' Must be set before LoadBerechtigungen runs at the end of the constructor, which
            ' reads its GroupLevel.
            m_secPolicyCopyRechnung = LROOESecurityProvider.GetInheritedSecPolicy("RechnungsverwaltungCopyRechnung")
            m_PluginManager = pluginmanager


            'ShowAlteMaske zeigt an ob die Neue oder die alte Maske geladen wird.
            If PropertyService.Get("RKVView.Rechnungsverwaltung.ShowAlteMaske", "False") = "True" Then
                ' The setting must equal exactly "True", and it defaults to "False". Both view
                ' models get the same data, but only the newer one receives the owner window twin.
                m_ViewModel = New MainFunctionsViewModel(m_ds, Rechnung, m_Status, m_secPolicy, m_PluginManager)
            Else
                m_ViewModel = New RechnungDetailViewModel(m_ds, Rechnung, m_Status, m_secPolicy, m_PluginManager,
                                                          twin)
            End If

            ' From here the XAML bindings read from and write to the chosen view model.
            Me.DataContext = m_ViewModel

            'Berechtigungen für das Löschen von Zusatzinformationen abfragen
            LoadBerechtigungen((Not IsDBNull(Rechnung.Item("IsQuittiert")) AndAlso Rechnung.Item("IsQuittiert")))

        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler im New " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both branches set the same caption, so the mode only decides whether the year is preset. The
    ''' recalculation below runs before any TextChanged handler is attached.
    ''' </summary>
    Private Sub RechnungDetail_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            If m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                cmdSave.Content = "Speichern"
            Else
                cmdSave.Content = "Speichern"
                tbJahr.SelectedValue = Now.Year
            End If

            'Brutto- und Anweisungsbetrag und SkontoNetto berechnen nach einer bestmmten Reihenfolge 
            BerechnenBruttoBetrag()
            AnweisungsbetragBerechnen()
            ' A stored SkontoNettoBetrag is kept as loaded, and discount amounts are computed only
            ' when it is null.
            If IsDBNull(m_ViewModel.LoadRechnung.Item("SkontoNettoBetrag")) Then
                BerechnenSkontoBetrag()
            End If
            'Ereignisse für die betroffenen Textboxen nachträglich ran hängen
            'grund: der Schritte davor müssen zuerst abgearbeitet werden
            AddHandler tbSkonto.TextChanged, AddressOf tbSkonto_TextChanged
            ' Added here rather than in XAML, so that the text the first recalculation writes does
            ' not start another chain of calculations.
            AddHandler tbMwst.TextChanged, AddressOf tbMwst_TextChanged

            ' Makes the combo box read its selected value again from the view model, now that
            ' DataContext and row values are in place.
            cmbBereich.GetBindingExpression(Selector.SelectedValueProperty).UpdateTarget()

        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler im Onload " & vbNewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The caller passes false when IsQuittiert is DBNull. Deleting and editing additional
    ''' information is allowed only with write permission on a non-acknowledged invoice. The copy
    ''' button shows for GroupLevel 500 or less, so 500 shows it and 501 hides it. Errors are only
    ''' logged, not shown.
    ''' </summary>
    Private Sub LoadBerechtigungen(isQuittiert As Boolean)
        Try
            'Löschberechtigung?

            If m_secPolicy.AllowWrite AndAlso Not isQuittiert Then
                colDel.Visibility = Visibility.Visible
                dgRvZusatz.IsReadOnly = False
            Else
                colDel.Visibility = Visibility.Collapsed
                dgRvZusatz.IsReadOnly = True
            End If

            'Berechtigung vom Secpolicy CopyRechnung holen
            If Not m_secPolicyCopyRechnung.GroupLevel > 500 Then
                cmdCopy.Visibility = Visibility.Visible
            Else
                cmdCopy.Visibility = Visibility.Hidden
            End If


        Catch ex As Exception
            LogHandler.LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same read-only state that LoadBerechtigungen sets for an acknowledged invoice or
    ''' missing write permission.
    ''' </summary>
    Private Sub OpenAsQuittiert()
        colDel.Visibility = Visibility.Collapsed
        dgRvZusatz.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Relays the view model's Closed event, so whoever hosts this control must handle CloseWindow
    ''' to actually close the window.
    ''' </summary>
    Private Sub WindowSchliessen() Handles m_ViewModel.Closed
        'Um das aktuell angezeigte Window zu schliessen
        RaiseEvent CloseWindow(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Gross goes first because the gross discount is taken from the gross text, and the payment
    ''' amount needs both.
    ''' </summary>
    Private Sub tbMwst_TextChanged(sender As Object, e As TextChangedEventArgs)
        'Wird ausgelöst, wenn die Mwst geändert wird. 
        Try
            BerechnenBruttoBetrag()
            BerechnenSkontoBetrag()
            AnweisungsbetragBerechnen()

        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Wechseln der Mwst. " & vbNewLine & ex.Message,
                                 ex)
        End Try
    End Sub

    ''' <summary>
    ''' A discount change leaves gross unchanged, so the discount can be computed first from the
    ''' current gross text.
    ''' </summary>
    Private Sub tbSkonto_TextChanged(sender As Object, e As TextChangedEventArgs)
        'Wird ausgelöst, wenn Skonto-% geändert werden. 
        Try
            BerechnenSkontoBetrag()
            BerechnenBruttoBetrag()
            AnweisungsbetragBerechnen()

        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Skonto " & vbNewLine & ex.Message,
                                 ex)
        End Try
    End Sub


    Private Sub BerechnenBruttoBetrag()
        'Wird ausgelöst, wenn die Mwst. geändert wird, um den Bruttobetrag zu berechnen

        Try

            ' IsChecked is nullable, so when the box is indeterminate, Not gives Nothing, the If
            ' treats it as false, and nothing is calculated.
            If Not chkManuell.IsChecked Then
                If IsNumeric(tbNettobetrag.Text) AndAlso IsNumeric(tbMwst.Text) _
                    AndAlso tbNettobetrag.Text <> String.Empty AndAlso tbMwst.Text <> String.Empty _
                    Then
                    ' With net 33.33 and VAT 19, the box shows 39.66 while the row gets the
                    ' unrounded 39.6627.
                    tbBruttoBetrag.Text =
                        FormatNumber(CDbl(tbNettobetrag.Text)*(1 + (CDbl(tbMwst.Text)/100)), 2)
                    m_ViewModel.LoadRechnung.Item("Bruttobetrag") = CDbl(tbNettobetrag.Text)*(1 + (CDbl(tbMwst.Text)/100))
                End If
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Berechnen Bruttobetrag " & vbNewLine & ex.Message,
                                 ex)
        End Try

    End Sub

    Private Sub BerechnenSkontoBetrag()
        'Berechnet die Skontobeträge aus Netto- und Bruttobetrag

        Try
            'Berechnet den Skonto-Nettobetrag aus dem Nettobetrag
            If Not tbSkonto.Text = String.Empty AndAlso Not tbNettobetrag.Text = String.Empty _
                AndAlso IsNumeric(tbNettobetrag.Text) AndAlso IsNumeric(tbSkonto.Text) Then

                ' With net 100 and discount 2 this gives 2.00. The row then gets the formatted
                ' text, not a number.
                tbSkontoNetto.Text =
                    FormatNumber(CDbl(tbNettobetrag.Text)*CDbl(tbSkonto.Text)/100, 2)
                m_ViewModel.LoadRechnung.Item("SkontoNettobetrag") = tbSkontoNetto.Text
            Else
                tbSkontoNetto.Text = ""
                m_ViewModel.LoadRechnung.Item("SkontoNettobetrag") = DBNull.Value
                ' If the percentage is valid but the net box is empty, the percentage stays in the
                ' row and only the derived amount is cleared.
                If Not IsNumeric(tbSkonto.Text) Then m_ViewModel.LoadRechnung.Item("Skonto") = DBNull.Value
            End If
            'Berechnet den Skontobetrag aus dem Bruttobetrag
            If Not tbSkonto.Text = String.Empty AndAlso Not tbBruttoBetrag.Text = String.Empty _
                AndAlso IsNumeric(tbBruttoBetrag.Text) AndAlso IsNumeric(tbSkonto.Text) Then

                ' With gross 119 and discount 2 this gives 2.38.
                tbSkontobetrag.Text =
                    FormatNumber(CDbl(tbBruttoBetrag.Text)*CDbl(tbSkonto.Text)/100, 2)
                m_ViewModel.LoadRechnung.Item("SkontoBruttoBetrag") = tbSkontobetrag.Text
            Else
                tbSkontobetrag.Text = ""
                m_ViewModel.LoadRechnung.Item("SkontoBruttoBetrag") = DBNull.Value
                If Not IsNumeric(tbSkonto.Text) Then m_ViewModel.LoadRechnung.Item("Skonto") = DBNull.Value
            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Berechnen Skontobetrag " & vbNewLine & ex.Message,
                                 ex)
        End Try

    End Sub

    Private Sub AnweisungsbetragBerechnen()
        'Berechnung des Anweisungsbetrags


        Try
            ' Until one of the net, VAT or discount boxes has had focus, the payment amount loaded
            ' with the invoice stays untouched.
            If m_Textchanged Then

                If Not tbSkontobetrag.Text = String.Empty Then
                    ' With gross 119 and discount 2.38 this gives 116.62, unformatted via CStr. An
                    ' empty or non-numeric gross makes CDbl throw, which ends in the error dialog
                    ' below.
                    tbAnweisungsbetrag.Text =
                        CStr(CDbl(tbBruttoBetrag.Text) - CDbl(tbSkontobetrag.Text))
                    m_ViewModel.LoadRechnung.Item("Anweisungsbetrag") = CDbl(tbBruttoBetrag.Text) - CDbl(tbSkontobetrag.Text)
                Else
                    If Not tbBruttoBetrag.Text = String.Empty Then
                        ' Without a discount, the payment amount is the gross formatted to two
                        ' decimals, and the row stores that string.
                        tbAnweisungsbetrag.Text = FormatNumber(tbBruttoBetrag.Text, 2)
                        m_ViewModel.LoadRechnung.Item("Anweisungsbetrag") = FormatNumber(tbBruttoBetrag.Text, 2)
                    End If

                End If

            End If


        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Berechnen AnweisungsbetragBerechnen " & vbNewLine & ex.Message,
                                 ex)
        End Try

    End Sub

    Private Sub tbNettobetrag_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbNettobetrag.GotFocus
        ' The flag is never reset, so once set it stays set for the life of this control.
        m_Textchanged = True
    End Sub

    Private Sub tbMwst_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbMwst.GotFocus
        m_Textchanged = True
    End Sub

    Private Sub tbSkonto_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbSkonto.GotFocus
        m_Textchanged = True
    End Sub

    Private Sub tbHaftruecklass_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbHaftruecklass.TextChanged

        Try
            ' Only an emptied box is pushed into the row as DBNull. Non-empty input is left to the
            ' binding.
            If tbHaftruecklass.Text = String.Empty Then
                m_ViewModel.LoadRechnung.Item("Haftruecklass") = DBNull.Value
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Haftruecklass " & vbNewLine & ex.Message,
                                 ex)
        End Try

    End Sub

    ''' <summary>
    ''' Net changes have no TextChanged handler, so this is the only place a new net amount reaches
    ''' the gross and discount fields. The flag was already set by GotFocus, so the payment amount
    ''' is recalculated as well.
    ''' </summary>
    Private Sub tbNettobetrag_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbNettobetrag.LostFocus
        ' Inputbox bei Nettobetrag auf 2 Kommastellen setzten 

        Try
            If IsNumeric(tbNettobetrag.Text) Then
                ' With "100" this gives the value with two decimals in the current culture, and
                ' that text is written into the row.
                tbNettobetrag.Text = FormatNumber(tbNettobetrag.Text, 2)
                m_ViewModel.LoadRechnung.Item("Nettobetrag") = tbNettobetrag.Text
                BerechnenBruttoBetrag()
                BerechnenSkontoBetrag()
                AnweisungsbetragBerechnen()
            End If

        Catch ex As Exception
            LogHandler.ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Nettobetrag " & vbNewLine & ex.Message,
                                 ex)
        End Try

    End Sub

    Private Sub tbVorbuchnr_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbVorbuchnr.GotFocus
        ' Selects the whole entry, so typing replaces the old number instead of appending to it.
        Me.tbVorbuchnr.SelectAll()
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs)


    End Sub

    Private Sub CmdSave_Click_1(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
    End Sub

End Class
