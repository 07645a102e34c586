' Stands in for the maker's ObnorelFunctions library: reads one value out of a "name=value" parameter list.
Namespace ObnorelFunctions
    Public Module ParamsList
        Public Enum paramsListDelimiter
            LineBreak
        End Enum

        ' the value of the first line whose name equals name (case-insensitive), "" if none
        Public Function GetParamValue(params As String, name As String, delimiter As paramsListDelimiter) As String
            For Each line In Split(params & "", vbLf)
                Dim i = line.IndexOf("=")
                If i > 0 AndAlso String.Equals(line.Substring(0, i), name, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(i + 1).TrimEnd(ControlChars.Cr)
            Next
            Return ""
        End Function
    End Module
End Namespace
