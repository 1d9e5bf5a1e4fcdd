' Stand-in (replacement) for the maker's base library: string helpers.

Public Class clsString

    ''' <summary>Puts str in quote characters, e.g. "a]b" gives "[a]]b]" (the closing character inside is doubled).
    ''' strQuoteChars: one character for both ends or two (opening, closing). With blnNotIfQuoted a text that
    ''' already starts and ends with them is returned unchanged, so "[master]" is not quoted twice.
    ''' An empty text gives strRetIfEmpty.</summary>
    Public Shared Function QuoteString(str As String, Optional strQuoteChars As String = "[]", Optional blnNotIfQuoted As Boolean = True, Optional strRetIfEmpty As String = "") As String
        If String.IsNullOrEmpty(str) Then Return strRetIfEmpty
        Dim q1 As Char = strQuoteChars(0), q2 As Char = strQuoteChars(strQuoteChars.Length - 1)
        If blnNotIfQuoted AndAlso str.Length > 1 AndAlso str(0) = q1 AndAlso str(str.Length - 1) = q2 Then Return str
        Return q1 & str.Replace(q2, q2 & q2) & q2
    End Function

    ''' <summary>Reverse of QuoteString: "[a]]b]" gives "a]b"; a text not in quotes is returned unchanged.</summary>
    Public Shared Function UnQuoteString(str As String, Optional strQuoteChars As String = "[]") As String
        Dim q1 As Char = strQuoteChars(0), q2 As Char = strQuoteChars(strQuoteChars.Length - 1)
        If str Is Nothing OrElse str.Length < 2 OrElse str(0) <> q1 OrElse str(str.Length - 1) <> q2 Then Return str
        Return str.Substring(1, str.Length - 2).Replace(q2 & q2, q2)
    End Function

    ''' <summary>Cuts str at strSep: the first occurrence (..FromLeft) or the last (..FromRight), searching from
    ''' intStartIndex if it is not -1. Right.. cuts off the part right of it and returns the left part, Left.. the
    ''' other way round. E.g. RightFromRight with "," turns "a, b," into "a, b". blnCutSep cuts the separator too.
    ''' Without the separator str comes back whole, or "" with blnEmptyIfNotFound.</summary>
    Public Shared Function CutString(str As String, strSep As String, eMode As clsEnums.CutStringLeftRightEnum, Optional blnCutSep As Boolean = True,
                                     Optional blnEmptyIfNotFound As Boolean = False, Optional intStartIndex As Integer = -1) As String
        Dim blnFromRight = eMode = clsEnums.CutStringLeftRightEnum.LeftFromRight OrElse eMode = clsEnums.CutStringLeftRightEnum.RightFromRight
        Dim i As Integer
        If blnFromRight Then
            i = If(intStartIndex < 0, str.LastIndexOf(strSep, StringComparison.Ordinal), str.LastIndexOf(strSep, intStartIndex, StringComparison.Ordinal))
        Else
            i = str.IndexOf(strSep, Math.Max(intStartIndex, 0), StringComparison.Ordinal)
        End If
        If i < 0 Then Return If(blnEmptyIfNotFound, "", str)
        If eMode = clsEnums.CutStringLeftRightEnum.RightFromLeft OrElse eMode = clsEnums.CutStringLeftRightEnum.RightFromRight Then
            Return str.Substring(0, If(blnCutSep, i, i + strSep.Length))
        End If
        Return str.Substring(If(blnCutSep, i + strSep.Length, i))
    End Function

    ''' <summary>Splits a list like "a; b;;c" into its trimmed, non-empty entries; "" gives an empty list.</summary>
    Public Shared Function ValueListStringToList(str As String, Optional strSep As String = ";") As List(Of String)
        If String.IsNullOrEmpty(str) Then Return New List(Of String)
        Return str.Split(New String() {strSep}, StringSplitOptions.None).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
    End Function

    ''' <summary>Splits one CSV line at strSep. With blnQuoted a separator inside quotes (strQuote, default ")
    ''' does not split, the quotes are removed and a doubled quote stands for one. blnTrim trims each value.
    ''' The line is text already, so strEncoding is not needed here.</summary>
    Public Shared Function SplitCSVLineToValues(strLine As String, Optional strSep As String = ";", Optional blnQuoted As Boolean = True, Optional blnTrim As Boolean = True,
                                                Optional strEncoding As String = "utf-8", Optional strQuote As String = Nothing) As String()
        Dim q As Char = If(String.IsNullOrEmpty(strQuote), """"c, strQuote(0))
        Dim lst As New List(Of String), sb As New Text.StringBuilder, blnInQuotes As Boolean = False
        Dim i As Integer = 0
        While i < strLine.Length
            If blnQuoted AndAlso strLine(i) = q Then
                If blnInQuotes AndAlso i + 1 < strLine.Length AndAlso strLine(i + 1) = q Then
                    sb.Append(q)
                    i += 1
                Else
                    blnInQuotes = Not blnInQuotes
                End If
            ElseIf Not blnInQuotes AndAlso String.CompareOrdinal(strLine, i, strSep, 0, strSep.Length) = 0 Then
                lst.Add(sb.ToString())
                sb.Clear()
                i += strSep.Length - 1
            Else
                sb.Append(strLine(i))
            End If
            i += 1
        End While
        lst.Add(sb.ToString())
        Return lst.Select(Function(s) If(blnTrim, s.Trim(), s)).ToArray()
    End Function
End Class
