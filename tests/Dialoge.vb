Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the message boxes that the forms open, in order, by pressing the button of the given
''' answer, and keeps their texts. An unexpected message box is closed and counts as a failure.
''' </summary>
Public Class Antworten
    Implements IDisposable

    Private ReadOnly m_Timer As New Timer With {.Interval = 50}
    Private ReadOnly m_Antworten As Queue(Of DialogResult)
    Public ReadOnly Property Texte As New List(Of String)

    Public Sub New(ParamArray antworten As DialogResult())
        m_Antworten = New Queue(Of DialogResult)(antworten)
        AddHandler m_Timer.Tick, AddressOf Beantworten
        m_Timer.Start()
    End Sub

    Public ReadOnly Property Offen As Integer
        Get
            Return m_Antworten.Count
        End Get
    End Property

    Private Sub Beantworten(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "MessageBoxForm" AndAlso f.Visible Then
                Texte.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                If m_Antworten.Count = 0 Then
                    Texte.Add("(unerwartet)")
                    f.Close()
                Else
                    Dim antwort As String = m_Antworten.Dequeue.ToString
                    f.Controls.OfType(Of Button).Single(Function(b) b.Text.Replace("&", "") = antwort).PerformClick()
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Dispose()
    End Sub
End Class

Public Module Formulare
    ''' <summary>A control of the form, found by its name.</summary>
    Public Function Finde(Of T As Control)(parent As Control, name As String) As T
        Return DirectCast(parent.Controls.Find(name, True).Single, T)
    End Function

    ''' <summary>Raises a protected On... method of a control, as the user's action would.</summary>
    Public Sub Ausloesen(target As Object, methode As String, args As EventArgs)
        target.GetType.GetMethod(methode, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Public, Nothing, {args.GetType}, Nothing).Invoke(target, {args})
    End Sub

    ''' <summary>Types a value into a grid cell and leaves it, as the user does.</summary>
    Public Sub Eingeben(grid As DataGridView, row As Integer, column As String, value As Object)
        grid.CurrentCell = grid.Rows(row).Cells(column)
        grid.Rows(row).Cells(column).Value = value
        grid.EndEdit()
        grid.BindingContext(grid.DataSource, grid.DataMember).EndCurrentEdit()
    End Sub

    ''' <summary>Lets the form's pending events run.</summary>
    Public Sub Warten()
        Application.DoEvents()
    End Sub
End Module
