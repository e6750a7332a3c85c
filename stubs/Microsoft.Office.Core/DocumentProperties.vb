' Stand-in for the Microsoft Office shared library (Microsoft.Office.Core, office.dll), which is COM and not to be
' had here: the document property collections a host program keeps per document, and the two enums the add-in names.
' Values are kept in memory and converted to the property's type, as the host does.
Namespace Microsoft.Office.Core

    Public Enum MsoDocProperties
        msoPropertyTypeNumber = 1
        msoPropertyTypeDate = 3
        msoPropertyTypeString = 4
        msoPropertyTypeFloat = 5
    End Enum

    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityForceDisable = 3
    End Enum

    Public Class DocumentProperty
        Private _value As Object

        Public Property Name As String
        Public Property Type As MsoDocProperties
        Public Property LinkToContent As Boolean

        Public Property Value As Object
            Get
                Return _value
            End Get
            Set(value As Object)
                Select Case Type
                    Case MsoDocProperties.msoPropertyTypeNumber : _value = CInt(value)
                    Case MsoDocProperties.msoPropertyTypeDate : _value = CDate(value)
                    Case MsoDocProperties.msoPropertyTypeFloat : _value = CDbl(value)
                    Case Else : _value = CStr(value)
                End Select
            End Set
        End Property
    End Class

    Public Class DocumentProperties
        Implements IEnumerable

        Friend ReadOnly Items As New List(Of DocumentProperty)

        ''' <summary>By name (case-insensitive); throws ArgumentException for a name it lacks.</summary>
        Default Public ReadOnly Property Item(Index As Object) As DocumentProperty
            Get
                For Each prop As DocumentProperty In Items
                    If String.Equals(prop.Name, CStr(Index), StringComparison.OrdinalIgnoreCase) Then Return prop
                Next
                Throw New ArgumentException("Invalid procedure call or argument: no document property named '" & CStr(Index) & "'.")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function Add(Name As String, LinkToContent As Boolean, Optional Type As Object = Nothing,
                            Optional Value As Object = Nothing, Optional LinkSource As Object = Nothing) As DocumentProperty
            For Each prop As DocumentProperty In Items
                If String.Equals(prop.Name, Name, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("A document property named '" & Name & "' already exists.")
            Next
            Dim added As New DocumentProperty With {.Name = Name, .LinkToContent = LinkToContent,
                .Type = If(Type Is Nothing, MsoDocProperties.msoPropertyTypeString, CType(Type, MsoDocProperties))}
            added.Value = Value
            Items.Add(added)
            Return added
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
