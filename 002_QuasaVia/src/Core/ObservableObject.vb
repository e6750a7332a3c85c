' Base class that lets derived models raise INotifyPropertyChanged notifications for WPF bindings.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

Namespace Core
<DataContract(Name:="ObservableObject")>
Public Class ObservableObject
    Implements INotifyPropertyChanged

    ' INotifyPropertyChanged
#Region "INotifyPropertyChanged"

    ''' <summary>
    ''' For notifying client when property in the Model changes
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so a setter such as
    ''' ProjFieldData.CustomSortID can call this with no argument.
    ''' </summary>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region 'INotifyPropertyChanged
End Class
End Namespace
