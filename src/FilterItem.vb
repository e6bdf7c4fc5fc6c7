' Holds one filter choice: a value to filter on, a label shown in its place, a comparison operator
' string and a selection flag. Only the selection flag can change after construction, and changing
' it notifies bound listeners through PropertyChanged.
Imports System.ComponentModel

Public Class FilterItem
  Implements INotifyPropertyChanged

  Private m_Value As Object
  Private m_DisplayValue As Object
  Private m_Comparer As String
  Private m_IsSelected As Boolean

  ReadOnly Property Value As Object
    Get
      Return m_Value
    End Get
  End Property

  ReadOnly Property DisplayValue As Object
    Get
      Return m_DisplayValue
    End Get
  End Property

  ReadOnly Property Comparer As String
    Get
      Return m_Comparer
    End Get
  End Property

  Property IsSelected As Boolean
    Get
      Return m_IsSelected
    End Get
    Set(value As Boolean)
      ' The event is raised only on a real change, so writing back the same value stays silent.
      If m_IsSelected <> value Then
        m_IsSelected = value
        OnPropertyChanged("IsSelected")
      End If
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Sub New(Value As Object, Optional DisplayValue As Object = Nothing, Optional Comparer As String = "=", Optional Selected As Boolean = False)
    m_Value = Value
    m_Comparer = Comparer
    ' The constructor sets the field directly, so no PropertyChanged event fires for the initial
    ' state.
    m_IsSelected = Selected
    ' Only Nothing falls back to Value; for example, New FilterItem(5) displays 5 and compares
    ' with "=".
    If DisplayValue IsNot Nothing Then
      m_DisplayValue = DisplayValue
    Else
      m_DisplayValue = Value
    End If
  End Sub

  Private Sub OnPropertyChanged(Name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
  End Sub

End Class
