' An empty view model: only an empty constructor on top of ObservableObject.
Imports QuasaVia.Core

Namespace MVVM.ViewModel
Public Class UpdateViewModel
    Inherits ObservableObject

    Sub New()

    End Sub
End Class
End Namespace
