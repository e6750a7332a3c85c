' Stand-in for Microsoft Project's field names and duration text: the names Project shows for the PjField members
' ("Text1", "Outline Code1", "Actual Start", "% Complete", ...), the kind of value each custom field holds, and
' durations written as days.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.MSProject

    Friend Module FieldNames

        Friend Enum FieldKind
            Text
            Number
            Flag
            DateKind
            DurationKind
        End Enum

        Private ReadOnly ShownAs As New Dictionary(Of String, String) From {
            {"PercentComplete", "% Complete"}, {"PhysicalPercentComplete", "Physical % Complete"},
            {"HyperlinkSubAddress", "Hyperlink SubAddress"}}

        ''' <summary>The name Project shows for a field; throws for a number that is no field.</summary>
        Friend Function FieldName(field As PjField) As String
            If Not [Enum].IsDefined(GetType(PjField), field) Then Throw New ArgumentException("The argument value is not valid: " & CLng(field) & " is not a field.")
            Dim shortName As String = field.ToString().Substring("pjTask".Length)
            If ShownAs.ContainsKey(shortName) Then Return ShownAs(shortName)
            Return Regex.Replace(shortName, "(?<=[a-z])(?=[A-Z])", " ")
        End Function

        ''' <summary>The field of a name as Project shows it (case and spaces do not matter); throws for an unknown name.</summary>
        Friend Function FieldConstant(name As String) As PjField
            Dim wanted As String = Regex.Replace(If(name, ""), "\s", "").ToLowerInvariant()
            For Each field As PjField In [Enum].GetValues(GetType(PjField))
                If Regex.Replace(FieldName(field), "\s", "").ToLowerInvariant() = wanted Then Return field
            Next
            Throw New ArgumentException("The field name '" & name & "' is not valid.")
        End Function

        Friend Function Kind(field As PjField) As FieldKind
            Dim shortName As String = field.ToString().Substring("pjTask".Length)
            If Regex.IsMatch(shortName, "^(Number\d+|Cost\d*|ActualCost|BaselineCost|Priority|PercentComplete|Work|FreeSlack|Type)$") Then Return FieldKind.Number
            If Regex.IsMatch(shortName, "^Flag\d+$") Then Return FieldKind.Flag
            If Regex.IsMatch(shortName, "^(Date|Start|Finish)\d+$") Then Return FieldKind.DateKind
            If Regex.IsMatch(shortName, "^(Duration\d+|ActualDuration)$") Then Return FieldKind.DurationKind
            Return FieldKind.Text
        End Function

        Friend Function ParseFlag(value As String) As Boolean
            Dim text As String = If(value, "").Trim().ToLowerInvariant()
            Return text = "yes" OrElse text = "true" OrElse text = "1" OrElse text = "-1"
        End Function

        ''' <summary>Minutes as days: "1 day", "2.5 days".</summary>
        Friend Function FormatDuration(minutes As Double, hoursPerDay As Double) As String
            Dim days As Double = Math.Round(minutes / (60 * hoursPerDay), 2)
            Return days.ToString("0.##", CultureInfo.CurrentCulture) & If(days = 1, " day", " days")
        End Function

        ''' <summary>Duration text to minutes: a number and a unit (m, h, d, w, mo; days when none; a leading "e" for
        ''' elapsed is accepted).</summary>
        Friend Function ParseDuration(text As String, hoursPerDay As Double) As Double
            Dim m As Match = Regex.Match(If(text, ""), "^\s*(-?[0-9]*[.,]?[0-9]+)\s*e?([a-zA-Z]*)")
            If Not m.Success Then Throw New ArgumentException("The duration '" & text & "' is not valid.")
            Dim amount As Double = Double.Parse(m.Groups(1).Value, NumberStyles.Float, CultureInfo.CurrentCulture)
            Dim unit As String = m.Groups(2).Value.ToLowerInvariant()
            If unit.StartsWith("mo") Then Return amount * 20 * hoursPerDay * 60
            If unit.StartsWith("m") Then Return amount
            If unit.StartsWith("h") Then Return amount * 60
            If unit.StartsWith("w") Then Return amount * 5 * hoursPerDay * 60
            Return amount * hoursPerDay * 60
        End Function

    End Module

End Namespace
