' A tree node that carries a data row with its own and its parent's Guid and takes its label from
' the row's konto_bereich_Name column. It also maps a numeric icon id to an image key that is used
' both normally and when selected.
Imports System.Windows.Forms

Public Class FmsNode
  Inherits TreeNode
  Private m_ID As Guid
  Private m_PID As Guid
  Private m_row As DataRow

  Sub New(Id As Guid, PId As Guid, Row As DataRow)
    m_ID = Id
    m_PID = PId
    m_row = Row
    ' If the row has no konto_bereich_Name column, the constructor throws here.
    Name = Row("konto_bereich_Name")
    Text = Row("konto_bereich_Name")
  End Sub

  ReadOnly Property ID As Guid
    Get
      Return m_ID
    End Get
  End Property

  ReadOnly Property PID As Guid
    Get
      Return m_PID
    End Get
  End Property

  ReadOnly Property Row As DataRow
    Get
      Return m_row
    End Get
  End Property

  Private Sub SetNodeIcon(IconId As Integer)
    Dim value As String
    Select Case IconId
      Case 2 'Liegenschaft-Icon
        value = "lieg"
      Case 3 'Objekt-Icon
        value = "objekt"
      Case 30 'Liegenschaft, fremdverwaltet
        value = "lieg_ix"
      Case 31 'Land
        value = "land"
      Case 4 'Geschoss
        value = "gesch"
      Case 10 'Außenplan
        value = "aussenpl"
      Case 11 'Schnitte
        value = "schnitt"
      Case 12 'Ansichten
        value = "ansicht"
      Case 26 'RG 1
        value = "16_1.gif"
      Case 27 'RG 2
        value = "16_2.gif"
      Case 28 'RG 3
        value = "16_3.gif"
      Case 29 'RG 10
        value = "16_10.gif"
      Case 32 'RG 20
        value = "16_20.gif"
      Case 33 'RG 30
        value = "16_30.gif"

      ' Any id not listed, for example 5, falls back to the objekt key. Keys must match the owning
      ' TreeView's ImageList keys exactly, including the .gif suffix where one is given.
      Case Else
        value = "objekt"
    End Select
    ' Setting both keys keeps the same icon while the node is selected.
    ImageKey = value
    SelectedImageKey = value
  End Sub

End Class
