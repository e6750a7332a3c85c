' Declares an empty view model whose behavior comes entirely from ObservableObject.
Imports QuasaVia.Core

Namespace MVVM.ViewModel
    Public Class AboutViewModel
        Inherits ObservableObject

    End Class
End Namespace
