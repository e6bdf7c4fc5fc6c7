' A WPF UserControl that edits one DataRowView record through a view model, chosen at construction
' from a setting, and keeps the record's derived amounts in step with what the user types. Netto
' and Mwst give the Bruttobetrag, and the Skonto rate gives the Skonto amounts on Netto and
' Brutto. Brutto less the Brutto Skonto gives the Anweisungsbetrag. Each calculation shows a
' two-decimal text in its box and writes the value into the record through LoadRechnung.
' Text-change and lost-focus handlers rerun these calculations in that order, and a flag set on
' focus holds back the Anweisungsbetrag until an amount box has been entered. Security policies
' decide which edit and copy controls are shown, and the view model's Closed event is passed on as
' CloseWindow.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports ISH.XMLStructure
Imports ISH.PropertyService
Imports ISH.LogHandler
Imports TORTERIO.BLL
Imports ISH.PlugInLib
Imports RKVView.Shared.Evsavik
Imports Secure.Interface


Partial Public Class MainFunctions
    Inherits UserControl

#Region "Declares"

    Private m_ds As ISHDataSource
    ''' <summary>
    ''' Typed as the common base of both view models the constructor can pick; WithEvents lets
    ''' WindowSchliessen handle its Closed event.
    ''' </summary>
    Private WithEvents m_ViewModel As RechnungMainViewModel
    ''' <summary>
    ''' Edit mode passed in; any value other than Bearbeiten makes Loaded preset the year box to the
    ''' current year.
    ''' </summary>
    Private m_Status As RechnungList.ModeEnumRechnung
    Public Event CloseWindow As System.EventHandler

    Private m_secPolicy As ISecurityPolicy  'Beinhaltet die Verzeichnisberechtigung
    ''' <summary>
    ''' Looked up by a fixed key, separate from the policy passed in; only its GroupLevel is used,
    ''' to decide whether the copy button shows.
    ''' </summary>
    Private m_secPolicyCopyRechnung As ISecurityPolicy
    ''' <summary>
    ''' Set by focus on Netto, Mwst or Skonto and never reset here; until then
    ''' AnweisungsbetragBerechnen does nothing, so the loaded Anweisungsbetrag is not overwritten
    ''' while the form first fills.
    ''' </summary>
    Private m_Textchanged As Boolean = False
    Private m_PluginManager As PlugInManager



#End Region

#Region "New"

    ''' <summary>
    ''' Both policies must be stored before LoadBerechtigungen reads them. Any exception is shown to
    ''' the user and not rethrown.
    ''' </summary>
    Public Sub New(ByVal ds As ISHDataSource, ByVal Rechnung As DataRowView, ByVal status As RechnungList.ModeEnumRechnung, ByVal secPol As ISecurityPolicy, ByVal pluginmanager As PlugInManager)
        Try
            InitializeComponent()
            m_ds = ds
            m_Status = status
            m_secPolicy = secPol
            m_secPolicyCopyRechnung = ISHPlugIn.LROOESecurityProvider.GetInheritedSecPolicy("RechnungsverwaltungCopyRechnung")
            m_PluginManager = pluginmanager

            ' The setting is compared as a string with "True" exactly, so any other value,
            ' including the default "False", selects RechnungDetailViewModel.
            If [Get](Of String)("RKVView.Rechnungsverwaltung.ShowAlteMaske", "False") = "True" Then
                m_ViewModel = New MainFunctionsViewModel(m_ds, Rechnung, m_Status, m_secPolicy, m_PluginManager)
            Else
                m_ViewModel = New RechnungDetailViewModel(m_ds, Rechnung, m_Status, m_secPolicy, m_PluginManager, Nothing)
            End If

            DataContext = m_ViewModel
            LoadBerechtigungen()
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler im New " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

#End Region

#Region "Control"

    ''' <summary>
    ''' Runs the calculations once with the bound values. The Skonto amounts are recomputed only
    ''' when the record has no SkontoNettoBetrag yet. The Anweisungsbetrag call has no effect here
    ''' while m_Textchanged is still False.
    ''' </summary>
    Private Sub MainFunctions_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        Try

            ' Both branches set the same caption; only a non-Bearbeiten mode presets the year.
            If m_Status = RechnungList.ModeEnumRechnung.Bearbeiten Then
                cmdSave.Content = "Speichern"
            Else
                cmdSave.Content = "Speichern"
                tbJahr.SelectedValue = Now.Year
            End If

            BerechnenBruttoBetrag()
            AnweisungsbetragBerechnen()

            If IsDBNull(m_ViewModel.LoadRechnung("SkontoNettoBetrag")) Then
                BerechnenSkontoBetrag()
            End If

            ' Attached here, after the first calculations, so text filled in before Loaded does
            ' not start the recalculation chain; Nettobetrag is recalculated on LostFocus instead.
            AddHandler tbSkonto.TextChanged, AddressOf tbSkonto_TextChanged
            AddHandler tbMwst.TextChanged, AddressOf tbMwst_TextChanged


            ' Re-reads the selected Bereich from its binding source once the data context is in
            ' place.
            cmbBereich.GetBindingExpression(Selector.SelectedValueProperty).UpdateTarget()
            SetExpanderState()

        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler im Onload " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the name box from its binding source so it follows the newly selected project
    ''' number; the Satzart and Bereich handlers below do the same for their text boxes.
    ''' </summary>
    Private Sub cbProjektnr_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cbProjektnr.SelectionChanged

        Try
            tbProjektname.UpdateLayout()
            tbProjektname.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln der Projektnr " & vbCrLf & ex.Message, ex)
        End Try

    End Sub

    Private Sub cmbSatzart_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cmbSatzart.SelectionChanged

        Try

            tbSatzart.UpdateLayout()
            tbSatzart.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln der Satzart " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub cmbBereich_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles cmbBereich.SelectionChanged

        Try

            tbBereichtext.UpdateLayout()
            tbBereichtext.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln der Symbole " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Write access shows the delete column and unlocks the extra-data grid. A copy-policy
    ''' GroupLevel of 500 or less shows the copy button; otherwise it is Hidden and keeps its layout
    ''' space. Errors here are only logged, not shown.
    ''' </summary>
    Private Sub LoadBerechtigungen()
        Try

            'Setzt die Berechtigungen für diese Form
            If m_secPolicy.AllowWrite = True Then
                Me.colDel.Visibility = System.Windows.Visibility.Visible
                Me.dgRvZusatz.IsReadOnly = False
            Else
                Me.colDel.Visibility = System.Windows.Visibility.Collapsed
                Me.dgRvZusatz.IsReadOnly = True
            End If

            'Setzt die Berechtigungen für Button Kopieren
            If m_secPolicyCopyRechnung.GroupLevel <= 500 Then
                Me.cmdCopy.Visibility = System.Windows.Visibility.Visible
            Else
                Me.cmdCopy.Visibility = System.Windows.Visibility.Hidden
            End If
        Catch ex As Exception
            LogError(GetType(MainFunctionsViewModel), "Fehler", ex)
        End Try
    End Sub

    Private Sub SetExpanderState()

        ' False is passed as the default when the setting is not present.
        Me.expInfo.IsExpanded = [Get](Of Boolean)("RKVView.Rechnungsverwaltung.ShowExtraInfo", False)

    End Sub

    ''' <summary>
    ''' Forwards the view model's Closed event so the host can close its window; the sender is this
    ''' control and the event args are Nothing.
    ''' </summary>
    Private Sub WindowSchliessen() Handles m_ViewModel.Closed
        RaiseEvent CloseWindow(Me, Nothing)
    End Sub

#End Region

#Region "Textbox"

    ''' <summary>
    ''' A new VAT rate changes Brutto, and with it the Brutto Skonto and the Anweisungsbetrag.
    ''' </summary>
    Private Sub tbMwst_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Try

            BerechnenBruttoBetrag()
            BerechnenSkontoBetrag()
            AnweisungsbetragBerechnen()
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln der Mwst. " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub tbSkonto_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Try

            ' The rate is written to the record before recalculating because BerechnenSkontoBetrag
            ' takes the Netto Skonto rate from the record, not from the box; empty or non-numeric
            ' text counts as 0.
            If tbSkonto.Text = String.Empty Then
                m_ViewModel.LoadRechnung("Skonto") = 0
            Else
                If IsNumeric(tbSkonto.Text) Then
                    m_ViewModel.LoadRechnung("Skonto") = tbSkonto.Text
                Else
                    m_ViewModel.LoadRechnung("Skonto") = 0
                End If
            End If
            BerechnenSkontoBetrag()
            BerechnenBruttoBetrag()
            AnweisungsbetragBerechnen()
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Skonto " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Netto times (1 + Mwst/100). For example, 1000 and 19 give 1190.00 in the box, and the record
    ''' gets the unrounded product. If either box is empty or not numeric, Brutto keeps its previous
    ''' value.
    ''' </summary>
    Private Sub BerechnenBruttoBetrag()
        Try
            If IsNumeric(tbNettobetrag.Text) Then
                If IsNumeric(tbMwst.Text) Then
                    If tbNettobetrag.Text <> String.Empty Then
                        If tbMwst.Text <> String.Empty Then
                            tbBruttoBetrag.Text = FormatNumber(CDbl(tbNettobetrag.Text) * (1.0 + (CDbl(tbMwst.Text) / 100.0)), 2)
                            m_ViewModel.LoadRechnung("Bruttobetrag") = CDbl(tbNettobetrag.Text) * (1.0 + (CDbl(tbMwst.Text) / 100.0))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Berechnen Bruttobetrag " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works in two halves: first the Netto Skonto from Netto and the record's rate, then, after
    ''' refreshing Brutto, the Brutto Skonto from Brutto and the box's rate. Both amounts go to the
    ''' record as their formatted text.
    ''' </summary>
    Private Sub BerechnenSkontoBetrag()
        Try
            If tbSkonto.Text <> String.Empty AndAlso tbNettobetrag.Text <> String.Empty AndAlso IsNumeric(tbNettobetrag.Text) AndAlso IsNumeric(tbSkonto.Text) Then
                ' E.g. Netto 1000 with a stored rate of 2 gives 20.00.
                tbSkontoNetto.Text = FormatNumber(tbNettobetrag.Text * m_ViewModel.LoadRechnung("Skonto") / 100, 2)
                m_ViewModel.LoadRechnung("SkontoNettobetrag") = tbSkontoNetto.Text
            Else
                ' A DBNull rate converts to an empty string, so a rate missing from the record
                ' clears the Netto Skonto and the rate. Otherwise the stored rate is written back
                ' into the box, which can raise tbSkonto_TextChanged once that handler is
                ' attached.
                If m_ViewModel.LoadRechnung("Skonto").ToString = String.Empty Then
                    tbSkontoNetto.Text = ""
                    m_ViewModel.LoadRechnung("SkontoNettobetrag") = DBNull.Value
                    m_ViewModel.LoadRechnung("Skonto") = DBNull.Value
                Else
                    tbSkonto.Text = m_ViewModel.LoadRechnung("Skonto")
                End If
            End If

            ' Refreshed here so the Brutto Skonto below uses the current Netto and Mwst.
            BerechnenBruttoBetrag()

            If tbSkonto.Text <> String.Empty AndAlso tbBruttoBetrag.Text <> String.Empty AndAlso IsNumeric(tbBruttoBetrag.Text) AndAlso IsNumeric(tbSkonto.Text) Then
                ' E.g. Brutto 1190.00 and a rate of 2 give 23.80.
                tbSkontobetrag.Text = FormatNumber(tbBruttoBetrag.Text * tbSkonto.Text / 100, 2)
                m_ViewModel.LoadRechnung("SkontoBruttoBetrag") = tbSkontobetrag.Text
            Else
                tbSkontobetrag.Text = ""
                m_ViewModel.LoadRechnung("SkontoBruttoBetrag") = DBNull.Value
                ' An unusable rate is cleared as well as the amount; a rate entered before the
                ' Bruttobetrag is kept.
                If Not IsNumeric(tbSkonto.Text) Then m_ViewModel.LoadRechnung("Skonto") = DBNull.Value
            End If
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Berechnen Skontobetrag " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Computes Brutto less the Brutto Skonto, or Brutto alone when there is no Skonto amount. For
    ''' example, 1190.00 and 23.80 give 1166.2. Nothing is written when both amount boxes are empty.
    ''' </summary>
    Private Sub AnweisungsbetragBerechnen()
        Try
            If m_Textchanged = True Then
                If tbSkontobetrag.Text <> String.Empty Then
                    ' The two texts are subtracted through implicit conversion, and this result is
                    ' not passed through FormatNumber, unlike the branch below.
                    tbAnweisungsbetrag.Text = tbBruttoBetrag.Text - tbSkontobetrag.Text
                    m_ViewModel.LoadRechnung("Anweisungsbetrag") = CDbl(tbBruttoBetrag.Text) - CDbl(tbSkontobetrag.Text)
                Else
                    If tbBruttoBetrag.Text <> String.Empty Then
                        tbAnweisungsbetrag.Text = FormatNumber(tbBruttoBetrag.Text, 2)
                        m_ViewModel.LoadRechnung("Anweisungsbetrag") = FormatNumber(tbBruttoBetrag.Text, 2)
                    End If
                End If

            End If
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Berechnen AnweisungsbetragBerechnen " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Focus on any of the three amount boxes enables AnweisungsbetragBerechnen for the rest of
    ''' this control's life.
    ''' </summary>
    Private Sub tbNettobetrag_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbNettobetrag.GotFocus
        m_Textchanged = True
    End Sub

    Private Sub tbMwst_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbMwst.GotFocus
        m_Textchanged = True
    End Sub

    Private Sub tbSkonto_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbSkonto.GotFocus
        m_Textchanged = True
    End Sub

    Private Sub tbBauschaden_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbBauschaden.TextChanged
        Try
            ' An emptied box stores DBNull in the record; other text is not handled here.
            If tbBauschaden.Text = String.Empty Then
                m_ViewModel.LoadRechnung("Bauschaden") = DBNull.Value
            End If
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Bauschaden " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub tbHaftruecklass_TextChanged(sender As Object, e As TextChangedEventArgs) Handles tbHaftruecklass.TextChanged
        Try
            ' Same rule as Bauschaden: emptying the box stores DBNull.
            If tbHaftruecklass.Text = String.Empty Then
                m_ViewModel.LoadRechnung("Haftruecklass") = DBNull.Value
            End If
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Haftruecklass " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Netto is recalculated on leaving the box rather than on each keystroke. The text is first
    ''' reformatted to two decimals in the regional number format. Non-numeric text leaves the box
    ''' and the record unchanged.
    ''' </summary>
    Private Sub tbNettobetrag_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbNettobetrag.LostFocus
        Try
            If IsNumeric(tbNettobetrag.Text) Then
                tbNettobetrag.Text = FormatNumber(tbNettobetrag.Text, 2)
                m_ViewModel.LoadRechnung("Nettobetrag") = tbNettobetrag.Text
                BerechnenBruttoBetrag()
                BerechnenSkontoBetrag()
                AnweisungsbetragBerechnen()
            End If
        Catch ex As Exception
            ShowError(GetType(MainFunctions), "Fehler beim Wechseln des Nettobetrag " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub tbVorbuchnr_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbVorbuchnr.GotFocus
        ' Selects the whole text so typing replaces the previous value.
        tbVorbuchnr.SelectAll()
    End Sub

#End Region

#Region "Commandknöpfe"

    Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

    End Sub


#End Region
End Class
