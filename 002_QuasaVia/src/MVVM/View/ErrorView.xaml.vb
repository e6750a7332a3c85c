' Code-behind for an error list window whose grid columns are generated at run time from whatever
' item type the errors have. The constructor wraps the errors in an ErrorViewModel and makes it
' the DataContext. When the grid loads, columns are built by reflection over the first item's
' public properties. Handlers then rebuild the columns when ErrorList is replaced, or when the
' current list gains items while the grid has no columns. ID and UID properties become hyperlink
' columns that call the view model's SelectTaskCommand, and every other property becomes a plain
' text column.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.IO
Imports QuasaVia.MVVM.ViewModel
Imports System.Collections.Specialized

Namespace MVVM.View
Public Class ErrorView

#Region "Fields"

    ''' <summary>
    ''' The view model is also the DataContext, so the hyperlink cells reach its SelectTaskCommand
    ''' through the grid.
    ''' </summary>
    Private _viewModel As ErrorViewModel

#End Region

#Region "Constructor"

    Public Sub New(errors As IEnumerable(Of Object))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _viewModel = New ErrorViewModel(errors)
        DataContext = _viewModel

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The columns must exist before the handlers are attached, so that items already present are
    ''' shown right away.
    ''' </summary>
    Private Sub ErrorDataGrid_Loaded(sender As Object, e As RoutedEventArgs)

        BuildColumns()
        HookListChanges()

    End Sub

    ''' <summary>
    ''' If the list starts empty, no columns are built, and the CollectionChanged handler builds
    ''' them once the first item arrives.
    ''' </summary>
    Private Sub HookListChanges()

        ' Try to hook the property
        AddHandler _viewModel.PropertyChanged, Sub(_s As Object, args As PropertyChangedEventArgs)
                                                    If args.PropertyName = "ErrorList" Then
                                                        BuildColumns()
                                                    End If
                                                End Sub

        ' If the collection already exists, hook it right away
        If _viewModel.ErrorList IsNot Nothing Then
            ' This handler is attached only to the list instance that exists at this moment.
            AddHandler _viewModel.ErrorList.CollectionChanged, Sub(_s As Object, _e As NotifyCollectionChangedEventArgs)
                                                                    ' Check if the DataGrid has no columns and the collection is populated
                                                                    If ErrorDataGrid.Columns.Count = 0 AndAlso _viewModel.ErrorList.Count > 0 Then
                                                                        BuildColumns()
                                                                    End If
                                                                End Sub
        End If
    End Sub

    ''' <summary>
    ''' Every column comes from the first item's type, so all rows are assumed to share that type's
    ''' properties. An empty or missing list leaves the grid with no columns.
    ''' </summary>
    Private Sub BuildColumns()

        ErrorDataGrid.Columns.Clear()

        ' A null view model and a null list both give Nothing here, which ends the build.
        Dim firstItem As Object = _viewModel?.ErrorList?.FirstOrDefault()
        If firstItem Is Nothing Then Exit Sub

        Dim properties = firstItem.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop In properties
            Dim propName = prop.Name
            Dim valueBinding As New Binding(propName)

            ' The comparison ignores case, so a property named "Id" or "uid" also becomes a
            ' clickable column.
            If String.Equals(propName, "ID", StringComparison.OrdinalIgnoreCase) Then
                ErrorDataGrid.Columns.Add(CreateHyperlinkColumn(SplitCamelCase(propName), "SelectTaskCommand", "ID:", valueBinding))
            ElseIf String.Equals(propName, "UID", StringComparison.OrdinalIgnoreCase) Then
                ErrorDataGrid.Columns.Add(CreateHyperlinkColumn(SplitCamelCase(propName), "SelectTaskCommand", "UID:", valueBinding))
            Else
                ' Text cells use the same 12-point size as the hyperlink cells.
                Dim textCol As New DataGridTextColumn() With {
                    .Header = SplitCamelCase(propName),
                    .Binding = valueBinding,
                    .FontSize = 12
                }
                ErrorDataGrid.Columns.Add(textCol)
            End If
        Next

    End Sub

    ''' <summary>
    ''' The template is built in code because the bound property name is known only at run time. The
    ''' visual tree is a TextBlock containing a Hyperlink, which contains a Run.
    ''' </summary>
    Private Function CreateHyperlinkColumn(header As String, commandPath As String, parameterPrefix As String, valueBinding As Binding) As DataGridTemplateColumn
        Dim dataTemplate As New DataTemplate()
        Dim textBlockFactory As New FrameworkElementFactory(GetType(TextBlock))
        Dim hyperlinkFactory As New FrameworkElementFactory(GetType(Hyperlink))
        Dim runFactory As New FrameworkElementFactory(GetType(Run))

        textBlockFactory.SetValue(TextBlock.FontSizeProperty, 12.0)
        textBlockFactory.SetValue(TextBlock.TextWrappingProperty, TextWrapping.NoWrap)
        textBlockFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)

        ' The Run element gets the value display
        runFactory.SetBinding(Run.TextProperty, valueBinding)

        ' Set Hyperlink command and parameter
        Dim commandBinding = New Binding("DataContext." & commandPath) With {
            .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGrid), 1)
        }
        ' A row's DataContext is the error item itself, so the command is looked up on the
        ' DataContext of the enclosing DataGrid.
        hyperlinkFactory.SetBinding(Hyperlink.CommandProperty, commandBinding)

        ' The parameter binds the same property as the displayed text and passes it through a
        ' PrefixValueConverter with the given prefix.
        Dim paramBinding As New Binding() With {
            .Path = New PropertyPath(valueBinding.Path.Path),
            .Converter = New Core.PrefixValueConverter() With {.Prefix = parameterPrefix},
            .StringFormat = parameterPrefix & "{0}"
        }

        hyperlinkFactory.SetBinding(Hyperlink.CommandParameterProperty, paramBinding)

        ' Compose hierarchy
        hyperlinkFactory.AppendChild(runFactory)
        textBlockFactory.AppendChild(hyperlinkFactory)

        dataTemplate.VisualTree = textBlockFactory

        ' A template column has no binding of its own to sort on, so SortMemberPath names the
        ' property directly.
        Return New DataGridTemplateColumn() With {
            .Header = header,
            .CellTemplate = dataTemplate,
            .CanUserSort = True,
            .SortMemberPath = If(valueBinding.Path IsNot Nothing, valueBinding.Path.Path, String.Empty)
        }
    End Function

    ''' <summary>
    ''' Inserts a space at each lowercase-to-uppercase change, so "ErrorMessage" becomes "Error
    ''' Message" and "TaskUID" becomes "Task UID". A name in all capitals, such as "UID", stays
    ''' unchanged.
    ''' </summary>
    Private Function SplitCamelCase(input As String) As String
        Return Regex.Replace(input, "([a-z])([A-Z])", "$1 $2")
    End Function

#End Region

End Class
End Namespace
