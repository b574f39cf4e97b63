Imports System.Globalization

' The SQL-literal helpers the GPS code calls; TorraNor's MelroroCommon passes its calls on to them.
Public Module MelroroCommon

    ''' <summary>Text for a quoted SQL string: quotes doubled, Nothing and DBNull give "".</summary>
    Public Function toSQLstr(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

    ''' <summary>Text for an integer column: the whole part of a number, else 0.</summary>
    Public Function toSQLint(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) OrElse Not IsNumeric(value) Then Return "0"
        Return Fix(CDec(value)).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Text for a decimal column, with a decimal point whatever the culture; else 0.</summary>
    Public Function toSQLdec(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) OrElse Not IsNumeric(value) Then Return "0"
        ' Text with a decimal point (XML, files) is read as such also where the culture's separator is a comma.
        Dim number As Decimal
        If TypeOf value Is String AndAlso Decimal.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number.ToString(CultureInfo.InvariantCulture)
        Return CDec(value).ToString(CultureInfo.InvariantCulture)
    End Function

End Module
