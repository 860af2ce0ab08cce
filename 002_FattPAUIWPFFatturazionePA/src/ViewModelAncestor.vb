' Base class that gives view models one helper for raising PropertyChanged by property name;
' Nothing signals that every property changed.
Imports System.ComponentModel

Public Class ViewModelAncestor
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Sub RaisePropertyChanged(Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
