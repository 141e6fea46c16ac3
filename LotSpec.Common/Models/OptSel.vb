Imports System.ComponentModel

Namespace Models
    ''' <summary>
    ''' One option of lotspec.xml (code and display name) or one code picked for a solve.
    ''' IsSelected is bound by the solve window, so it notifies.
    ''' </summary>
    Public Class OptSel
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property Code As String
        Public Property Name As String
        ''' <summary>The group the option belongs to; Nothing for codes built by hand (ALWAYS, MIRROR).</summary>
        Public Property OptGroup As OptGroup

        Private _isSelected As Boolean
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                If _isSelected = value Then Return
                _isSelected = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
            End Set
        End Property

        Public Sub New(code As String, name As String)
            Me.Code = code
            Me.Name = name
        End Sub
    End Class
End Namespace
